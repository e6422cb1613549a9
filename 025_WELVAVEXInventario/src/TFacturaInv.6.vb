' Reads a stored invoice back from the database through TQuery objects bound to
' _Transaccion.Conexion, one query per function. Each query filters on the invoice key held in
' _Cols: company, document type, branch, register and invoice number. Consultar_Historico loads
' the header into _Data as table "Encabezado" and clears _Eof. The two detail functions do not
' touch _Data; they return their rows as tables named "Detalle" and "Detalle_Lote". On any failure
' a function returns Nothing or False and leaves the reason in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES

Partial Public Class TFacturaInv
    Inherits TManagerTable

#Region "Metodos Generados"

    ''' <summary>
    ''' Returns the lot rows of one invoice, or Nothing if the query fails. Callers should check the
    ''' result for Nothing before using it.
    ''' </summary>
    Private Function Consultar_Detalle_Lote(ByVal pBuscar_Histo As Boolean) As DataTable
        Try
            Dim Qry As TQuery
            Qry = New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "TipoDoc_id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Caja_Id"))
            Qry.Selected(New TField("A", "Factura_Id"))
            Qry.Selected(New TField("A", "Detalle_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("A", "Lote_Numero"))
            Qry.Selected(New TField("A", "Lote_Cantidad"))
            Qry.Selected(New TField("A", "Lote_Vence"))
            Qry.Selected(New TField("A", "Lote_Fecha_Vencimiento"))


            ' pBuscar_Histo chooses the source table. True reads Factura_Detalle_Lote and False
            ' reads Ticket_Detalle_Lote. Both tables are read with the same alias and columns, so
            ' the returned table has the same shape either way.
            If pBuscar_Histo Then
                Qry.From(New TFrom("Factura_Detalle_Lote", "A"))
            Else
                Qry.From(New TFrom("Ticket_Detalle_Lote", "A"))
            End If

            ' All five key parts are compared for equality, so only lots of the single invoice
            ' identified by _Cols come back.
            Qry.Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
            Qry.Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Caja_id"), , New TValue(_Cols.Caja_Id))
            Qry.Where(New TField("A", "Factura_id"), , New TValue(_Cols.Factura_Id))

            ' A failed Open returns Nothing without writing _MsgError, so any message left there
            ' is from an earlier call. Only a thrown exception records a new one.
            If Qry.Open Then
                ' Naming the table lets callers find it by the name "Detalle_Lote", for example
                ' after adding it to a DataSet.
                Qry.Data.TableName = "Detalle_Lote"
                Return Qry.Data
            Else
                Return Nothing
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of the invoice in _Cols, together with article data and the
    ''' branch's current cost. By default only lines with quantity left to return are included.
    ''' Returns Nothing on failure after logging through Metodos.Save_Msg.
    ''' </summary>
    Private Function Consultar_Detalle_Historico(Optional ByVal pVerficaSaldo As Boolean = True) As DataTable
        Try
            Dim Qry As TQuery

            ' Both expressions compute the same value, Detalle_Cantidad minus Detalle_Saldo, under
            ' two column names, Cantidad and Cantidad_Dev. For example, a line with quantity 10
            ' and balance 4 gives 6 in both columns.
            Dim Etiqueta_Cantidad As New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad")
            Dim Etiqueta_Cantidad_Devuelta As New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad_Dev")

            Qry = New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "TipoDoc_id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Caja_Id"))
            Qry.Selected(New TField("A", "Factura_Id"))
            Qry.Selected(New TField("A", "Detalle_Id"))
            Qry.Selected(New TField("A", "Articulo_Id"))
            Qry.Selected(New TField("B", "Articulo_Nombre"))
            Qry.Selected(New TField("A", "Bodega_Id"))
            Qry.Selected(New TField("A", "Detalle_Fecha", "Fecha"))
            Qry.Selected(Etiqueta_Cantidad)
            Qry.Selected(Etiqueta_Cantidad_Devuelta)
            Qry.Selected(New TField("A", "Detalle_Saldo", "Saldo"))
            Qry.Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Unitario"))
            Qry.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
            Qry.Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
            Qry.Selected(New TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
            Qry.Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
            Qry.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
            Qry.Selected(New TField("A", "Detalle_Gasto_Monto", "Gasto_Monto"))
            Qry.Selected(New TField("A", "Detalle_Puntaje", "Puntaje"))
            Qry.Selected(New TField("A", "Detalle_Total", "Total"))
            Qry.Selected(New TField("A", "Detalle_AcumMonedero", "AcumMonedero"))
            Qry.Selected(New TField("A", "Detalle_PorcMonedero", "PorcMonedero"))
            Qry.Selected(New TField("A", "Detalle_Regalo", "Regalo"))
            Qry.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar", "Costo_Unitario_Dolar"))
            Qry.Selected(New TField("A", "Detalle_Tipo_Cambio", "Tipo_Cambio"))
            ' The current cost for the article at this branch is returned as Costo_Promedio, while
            ' Costo_Fact repeats the unit cost stored on the line. This lets the caller compare
            ' the two.
            Qry.Selected(New TField("C", "AxS_Costo_Actual", "Costo_Promedio"))
            Qry.Selected(New TField("C", "AxS_Costo_Actual_Dolar", "Costo_Promedio_Dolar"))
            ' Manejo_Costo is a fixed literal column with the same value on every row, not read
            ' from any table.
            Qry.Selected(New TValue("CACTU", "Manejo_Costo"))
            Qry.Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Fact"))
            Qry.Selected(New TField("A", "Detalle_Unidad_Simbolo", "Unidad_Simbolo"))
            Qry.Selected(New TField("A", "Detalle_Peso_Total", "Peso_Total"))
            Qry.Selected(New TField("B", "Articulo_Aplica_Lote"))
            Qry.Selected(New TField("B", "Articulo_Vence"))
            Qry.Selected(New TField("B", "Articulo_Dias_Vence"))


            ' The three tables are linked only by the equality filters below, so they act as an
            ' inner join. A detail line with no matching Articulo_Info row, or no
            ' Articulo_x_Sucursal row for its branch, is left out of the result.
            Qry.From(New TFrom("Factura_Detalle", "A"))
            Qry.From(New TFrom("Articulo_Info", "B"))
            Qry.From(New TFrom("Articulo_x_Sucursal", "C"))

            Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))

            ' The document type comes from these three alternatives, not from _Cols.TipoDoc_id.
            ' Lines stored under Factura, Apertura_Caja or Cierre_Caja can all match, as long as
            ' the other key parts agree.
            Qry.WhereOR(New TField("A", "TipoDoc_id"), , New TValue(TTipoDoc.Factura))
            Qry.WhereOR(New TField("A", "TipoDoc_id"), , New TValue(TTipoDoc.Apertura_Caja))
            Qry.WhereOR(New TField("A", "TipoDoc_id"), , New TValue(TTipoDoc.Cierre_Caja))

            Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Caja_Id"), , New TValue(_Cols.Caja_Id))
            Qry.Where(New TField("A", "Factura_Id"), , New TValue(_Cols.Factura_Id))
            Qry.Where(New TField("B", "Emp_Id"), , New TField("A", "Emp_Id"))
            Qry.Where(New TField("B", "Articulo_Id"), , New TField("A", "Articulo_Id"))

            Qry.Where(New TField("C", "Emp_Id"), , New TField("A", "Emp_Id"))
            Qry.Where(New TField("C", "Suc_Id"), , New TField("A", "Suc_Id"))
            Qry.Where(New TField("C", "Articulo_Id"), , New TField("A", "Articulo_Id"))

            ' With the default True, only lines whose quantity is greater than their balance are
            ' kept. For example, quantity 5 with balance 5 gives Cantidad 0 and the line is
            ' dropped. Passing False returns every line regardless of balance.
            If pVerficaSaldo Then
                Qry.Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Saldo"))
            End If

            If Qry.Open Then
                Qry.Data.TableName = "Detalle"
                Return Qry.Data
            Else
                Metodos.Save_Msg(Me, Qry.MSG_Error, "Consultar_Detalle_Historico")
                _MsgError = Qry.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Loads the invoice header for the key in _Cols into _Data. Returns True only when at least
    ''' one row is found.
    ''' </summary>
    Private Function Consultar_Historico() As Boolean
        Try
            Dim Qry As TQuery
            ' Factura_Servicios is overridden when a return exists. Devolucion_Id is null when no
            ' return row joins and is replaced by 0. A value of 0 takes A.Factura_Servicios, and
            ' anything else gives 0. For example, with no return the stored value passes through,
            ' but with return id 7 the column reads 0.
            Dim Factura_Servicios As New TCase(New TIsNull(New TField("FD", "Devolucion_Id"), New TValue(0)), New TValue(0), "Factura_Servicios")
            Factura_Servicios.AddWhen(New TValue(0), New TField("A", "Factura_Servicios"))

            ' A left join keeps the header even when no Factura_Devolucion row exists. The join
            ' links the return's TipoDoc_Factura, Suc_Factura and Caja_Factura columns to the
            ' invoice key. If several return rows match, the header comes back once per match.
            Dim Tabla_Devolucion As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "FD")
            Tabla_Devolucion.Where(New TField("A", "Emp_Id"), , New TField("FD", "Emp_Id"))
            Tabla_Devolucion.Where(New TField("A", "TipoDoc_Id"), , New TField("FD", "TipoDoc_Factura"))
            Tabla_Devolucion.Where(New TField("A", "Suc_Id"), , New TField("FD", "Suc_Factura"))
            Tabla_Devolucion.Where(New TField("A", "Caja_Id"), , New TField("FD", "Caja_Factura"))
            Tabla_Devolucion.Where(New TField("A", "Factura_Id"), , New TField("FD", "Factura_Id"))

            Qry = New TQuery(_Transaccion.Conexion)

            Qry.Selected(New TField("A", "Emp_Id"))
            Qry.Selected(New TField("A", "TipoDoc_id"))
            Qry.Selected(New TField("A", "Suc_Id"))
            Qry.Selected(New TField("A", "Caja_Id"))
            Qry.Selected(New TField("A", "Factura_Id"))
            Qry.Selected(New TField("A", "Tipo_Id"))
            Qry.Selected(New TField("A", "SubDoc_id"))
            Qry.Selected(New TField("A", "Bodega_Id"))
            Qry.Selected(New TField("A", "Cliente_Id"))
            Qry.Selected(New TField("A", "Operacion_id"))
            Qry.Selected(New TField("A", "Cierre_id"))
            Qry.Selected(New TField("A", "Usuario_Id"))
            Qry.Selected(New TField("A", "Vendedor_Id"))
            Qry.Selected(New TField("A", "Factura_Fecha"))
            Qry.Selected(New TField("A", "Factura_Articulos"))
            Qry.Selected(New TField("A", "Factura_Cliente"))
            Qry.Selected(New TField("A", "Factura_Puntos"))
            Qry.Selected(New TField("A", "Factura_Costo"))

            Qry.Selected(New TField("A", "Factura_Exento"))                     'TotalExento
            Qry.Selected(New TField("A", "Factura_Exento_Bruto"))               'TotalExentoBruto 
            Qry.Selected(New TField("A", "Factura_Gravado"))                    'TotalGravado
            Qry.Selected(New TField("A", "Factura_Gravado_Bruto"))              'TotalGravadoBruto
            Qry.Selected(New TField("A", "Factura_Subtotal"))
            Qry.Selected(New TField("A", "Factura_Descuento"))
            Qry.Selected(New TField("A", "Factura_Impuesto"))
            Qry.Selected(New TField("A", "Factura_Gasto"))
            Qry.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            Qry.Selected(New TField("A", "Factura_Redondeo"))
            Qry.Selected(New TField("A", "Factura_Total"))
            Qry.Selected(New TField("A", "Factura_Saldo"))
            Qry.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            Qry.Selected(New TField("A", "Factura_AcumMonedero"))
            Qry.Selected(New TField("A", "MonederoTarj_id"))
            Qry.Selected(New TField("A", "Factura_OnLine"))
            Qry.Selected(New TField("A", "Factura_FP_Efectivo"))
            Qry.Selected(New TField("A", "Factura_FP_Tarjeta"))
            Qry.Selected(New TField("A", "Factura_FP_Cheque"))
            Qry.Selected(New TField("A", "Factura_FP_Monedero"))
            Qry.Selected(New TField("A", "Factura_FP_NotaCredito"))
            Qry.Selected(New TField("A", "Factura_FP_Cupon"))
            Qry.Selected(New TField("A", "Factura_FP_Puntos"))
            Qry.Selected(New TField("A", "Factura_Costo_Dolar"))
            Qry.Selected(New TField("A", "Factura_Cedi"))
            'Pre-Factura
            Qry.Selected(New TField("A", "PreFactura_id"))
            'Serie
            Qry.Selected(New TField("A", "Serie_id"))
            Qry.Selected(New TField("A", "Resolucion_id"))
            Qry.Selected(New TField("A", "Identificacion_Id"))
            Qry.Selected(New TField("A", "Identificacion_Nombre"))
            Qry.Selected(New TField("A", "Identificacion_Direccion"))
            Qry.Selected(New TField("A", "Factura_Estado"))
            Qry.Selected(New TField("A", "Factura_Descuento_FP"))
            Qry.Selected(New TField("A", "Factura_Descuento_Tarjeta_FP"))
            Qry.Selected(New TField("A", "Factura_Numero"))
            Qry.Selected(New TField("A", "Factura_Clave_Numerica"))
            Qry.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))

            Qry.Selected(New TField("A", "Factura_Folio_Electronico"))
            Qry.Selected(New TField("A", "Factura_Correo"))
            Qry.Selected(New TField("A", "Formato_Id_Identificacion"))
            Qry.Selected(New TField("A", "Factura_Exonera_Tipo"))
            Qry.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            Qry.Selected(New TField("A", "Factura_Exonera_Nombre"))
            Qry.Selected(New TField("A", "Factura_Exonera_Fecha"))
            Qry.Selected(New TField("A", "Factura_Exonera_Porcentaje"))

            Qry.Selected(Factura_Servicios)

            Qry.From(New TFrom("Factura_Encabezado", "A"))
            Qry.From(Tabla_Devolucion)

            Qry.Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
            Qry.Where(New TField("A", "TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
            Qry.Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
            Qry.Where(New TField("A", "Caja_Id"), , New TValue(_Cols.Caja_Id))
            Qry.Where(New TField("A", "Factura_Id"), , New TValue(_Cols.Factura_Id))

            ' Two outcomes both return False: a failed Open logs the query error, and an empty
            ' result means no invoice with this key.
            If Qry.Open Then
                If Qry.RowCount > 0 Then
                    ' Clear() runs before the Add, so the new Encabezado table is added after
                    ' whatever reset Clear performs rather than before it.
                    _Eof = False
                    Clear()
                    Qry.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Qry.Data)
                    Return True
                Else
                    ' This message says the invoice does not exist. It is what callers see when
                    ' the key matches no header.
                    _MsgError = "La factura no existe"
                    Return False
                End If
            Else
                Metodos.Save_Msg(Me, Qry.MSG_Error, "Consultar_Historico")
                _MsgError = Qry.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
