' Reads the tax lines, the return header and the return detail lines for the document whose keys
' are held in _Cols. Each read goes through a TQuery opened on the connection of the current
' _Transaccion. All four methods filter on the same company, document type, branch, register and
' document number columns, so _Cols must be filled before any of them runs. The tax and detail
' readers choose between a Ticket_ table and a Factura_ table, either by a flag or by being two
' separate methods. On failure each method logs through Metodos.Save_Msg, copies the message into
' _MsgError and returns False or Nothing, so callers must check the result before using a table.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad

Partial Public Class TFacturaInv
    Inherits TManagerTable


    ''' <summary>
    ''' Fills pDtImpuestos with every tax row of the current document and returns True. If the query
    ''' fails, pDtImpuestos keeps whatever it held before and False is returned, so the table should
    ''' only be used when the result is True. With pBuscar_Histo set, rows come from
    ''' Factura_Detalle_Impuestos, otherwise from Ticket_Detalle_Impuestos.
    ''' </summary>
    Private Function Cargar_Impuestos(ByVal pBuscar_Histo As Boolean, ByRef pDtImpuestos As DataTable) As Boolean
        Try
            Dim oImpuesto As New TQuery(_Transaccion.Conexion)

            oImpuesto.Selected(New TField("A", "Emp_Id"))
            oImpuesto.Selected(New TField("A", "TipoDoc_id"))
            oImpuesto.Selected(New TField("A", "Suc_Id"))
            oImpuesto.Selected(New TField("A", "Caja_Id"))
            oImpuesto.Selected(New TField("A", "Factura_Id"))
            oImpuesto.Selected(New TField("A", "Detalle_Id"))
            oImpuesto.Selected(New TField("A", "Articulo_Id"))
            oImpuesto.Selected(New TField("A", "Impuesto_Id"))
            ' The third argument is the column alias in the result, so readers of the table find
            ' Porc, Cant, Precio, Porc_Original and Porc_Exoneracion rather than the stored
            ' Impuesto_ names.
            oImpuesto.Selected(New TField("A", "Impuesto_Porc", "Porc"))
            oImpuesto.Selected(New TField("A", "Impuesto_Cant", "Cant"))
            oImpuesto.Selected(New TField("A", "Impuesto_Precio", "Precio"))
            oImpuesto.Selected(New TField("A", "Impuesto_Porc_Original", "Porc_Original"))
            oImpuesto.Selected(New TField("A", "Impuesto_Porc_Exoneracion", "Porc_Exoneracion"))

            If pBuscar_Histo Then
                oImpuesto.From(New TFrom("Factura_Detalle_Impuestos", "A", True))
            Else
                oImpuesto.From(New TFrom("Ticket_Detalle_Impuestos", "A", True))
            End If

            ' These five equality filters on the key in _Cols narrow the rows to one document.
            ' Dropping any of them would mix in rows from other branches, registers or documents
            ' that share the same number.
            oImpuesto.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oImpuesto.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oImpuesto.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oImpuesto.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oImpuesto.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oImpuesto.Open Then
                ' The table gets the fixed name Impuestos whichever source table was read.
                oImpuesto.Data.TableName = "Impuestos"
                pDtImpuestos = oImpuesto.Data
                Return True
            Else
                ' On this path the error is logged and also kept in _MsgError, as on the
                ' exception path below.
                Metodos.Save_Msg(Me, oImpuesto.MSG_Error, "Cargar_Impuestos")
                _MsgError = oImpuesto.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are logged with ex.Source as the location instead of the method name, and
            ' they give the same False result as a failed Open.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the Factura_Devolucion rows whose Devolucion_Id equals _Cols.Factura_Id.
    ''' Suc_Factura, Caja_Factura, Factura_Id and TipoDoc_Factura carry the key of the invoice the
    ''' return points to. On failure it returns Nothing with _MsgError set.
    ''' </summary>
    Private Function Consultar_Devolucion() As DataTable
        Try
            Dim oDevolucion As New TQuery(_Transaccion.Conexion)

            oDevolucion.Selected(New TField("A", "Emp_Id"))
            oDevolucion.Selected(New TField("A", "TipoDoc_id"))
            oDevolucion.Selected(New TField("A", "Suc_Id"))
            oDevolucion.Selected(New TField("A", "Caja_Id"))
            oDevolucion.Selected(New TField("A", "Devolucion_Id"))
            oDevolucion.Selected(New TField("A", "Suc_Factura"))
            oDevolucion.Selected(New TField("A", "Caja_Factura"))
            oDevolucion.Selected(New TField("A", "Factura_Id"))
            oDevolucion.Selected(New TField("A", "TipoDoc_Factura"))

            oDevolucion.From(New TFrom("Factura_Devolucion", "A", True))

            oDevolucion.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDevolucion.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oDevolucion.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oDevolucion.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            ' Devolucion_Id is matched against _Cols.Factura_Id, so the document loaded into _Cols
            ' must be the return itself, not the invoice it refers to.
            oDevolucion.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oDevolucion.Open Then
                oDevolucion.Data.TableName = "Detalle_Devolucion"
                Return oDevolucion.Data
            Else
                Metodos.Save_Msg(Me, oDevolucion.MSG_Error, "Consultar_Devolucion")
                _MsgError = oDevolucion.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the detail lines of the current document from Ticket_Detalle, together with the
    ''' article name, lot flag and decimals from Articulo_Info. With pVerficaSaldo left at True,
    ''' only lines whose quantity is still above their saldo are returned; passing False returns
    ''' every line. On failure it returns Nothing with _MsgError set.
    ''' </summary>
    Private Function Consultar_Detalle_Devolucion(Optional ByVal pVerficaSaldo As Boolean = True) As DataTable
        Try
            Dim oDetalle As New TQuery(_Transaccion.Conexion)
            Dim mCantidad As TExpOperation
            Dim mCantidadDev As TExpOperation
            ' Both expressions compute Detalle_Cantidad minus Detalle_Saldo and differ only in
            ' their alias, giving the caller two columns that start from the same value. For a
            ' line with quantity 10 and saldo 3, Cantidad and Cantidad_Dev are both 7.
            mCantidad = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad")
            mCantidadDev = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad_Dev")

            oDetalle.Selected(New TField("A", "Emp_Id"))
            oDetalle.Selected(New TField("A", "TipoDoc_id"))
            oDetalle.Selected(New TField("A", "Suc_Id"))
            oDetalle.Selected(New TField("A", "Caja_Id"))
            oDetalle.Selected(New TField("A", "Factura_Id"))
            oDetalle.Selected(New TField("A", "Detalle_Id"))
            oDetalle.Selected(New TField("A", "Articulo_Id"))
            oDetalle.Selected(New TField("B", "Articulo_Nombre"))
            oDetalle.Selected(New TField("A", "Bodega_Id"))
            oDetalle.Selected(New TField("A", "Detalle_Fecha", "Fecha"))
            oDetalle.Selected(mCantidad)
            oDetalle.Selected(mCantidadDev)
            oDetalle.Selected(New TField("A", "Detalle_Saldo", "Saldo"))
            oDetalle.Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Unitario"))
            oDetalle.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
            oDetalle.Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
            oDetalle.Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
            oDetalle.Selected(New TField("A", "Detalle_Gasto_Monto", "Gasto_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Puntaje", "Puntaje"))
            oDetalle.Selected(New TField("A", "Detalle_Total", "Total"))
            oDetalle.Selected(New TField("A", "Detalle_AcumMonedero", "AcumMonedero"))
            oDetalle.Selected(New TField("A", "Detalle_PorcMonedero", "PorcMonedero"))
            oDetalle.Selected(New TField("A", "Detalle_Regalo", "Regalo"))
            oDetalle.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar", "Costo_Unitario_Dolar"))
            oDetalle.Selected(New TField("A", "Detalle_Tipo_Cambio", "Tipo_Cambio"))
            oDetalle.Selected(New TField("B", "Articulo_Aplica_Lote"))
            oDetalle.Selected(New TField("B", "Articulo_Decimales"))

            oDetalle.From(New TFrom("Ticket_Detalle", "A", True))
            oDetalle.From(New TFrom("Articulo_Info", "B", True))

            oDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDetalle.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oDetalle.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oDetalle.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' These two conditions compare columns rather than values, tying each detail row to
            ' the Articulo_Info row of the same company and article.
            oDetalle.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oDetalle.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' For example, quantity 5 with saldo 5 gives a difference of 0, so that line is
            ' dropped while the check is on. Quantity 5 with saldo 2 is kept, with Cantidad 3.
            If pVerficaSaldo Then
                oDetalle.Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Saldo"))
            End If

            If oDetalle.Open Then
                ' The result is named Detalle, the same name the historic reader gives its table.
                oDetalle.Data.TableName = "Detalle"
                Return oDetalle.Data
            Else
                ' The name logged with the error here is Consultar_Detalle, not the method's own
                ' name.
                Metodos.Save_Msg(Me, oDetalle.MSG_Error, "Consultar_Detalle")
                _MsgError = oDetalle.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs the same query as Consultar_Detalle_Devolucion, with the same aliases, filters and
    ''' pVerficaSaldo rule, but reads Factura_Detalle instead of Ticket_Detalle. The two column
    ''' lists must stay identical so both readers hand back tables of the same shape under the same
    ''' name.
    ''' </summary>
    Private Function Consultar_Detalle_Historico_Devolucion(Optional ByVal pVerficaSaldo As Boolean = True) As DataTable
        Try
            Dim mCantidad As TExpOperation
            Dim mCantidadDev As TExpOperation
            mCantidad = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad")
            mCantidadDev = New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad_Dev")

            Dim oDetalle As New TQuery(_Transaccion.Conexion)
            oDetalle.Selected(New TField("A", "Emp_Id"))
            oDetalle.Selected(New TField("A", "TipoDoc_id"))
            oDetalle.Selected(New TField("A", "Suc_Id"))
            oDetalle.Selected(New TField("A", "Caja_Id"))
            oDetalle.Selected(New TField("A", "Factura_Id"))
            oDetalle.Selected(New TField("A", "Detalle_Id"))
            oDetalle.Selected(New TField("A", "Articulo_Id"))
            oDetalle.Selected(New TField("B", "Articulo_Nombre"))
            oDetalle.Selected(New TField("A", "Bodega_Id"))
            oDetalle.Selected(New TField("A", "Detalle_Fecha", "Fecha"))
            oDetalle.Selected(mCantidad)
            oDetalle.Selected(mCantidadDev)
            oDetalle.Selected(New TField("A", "Detalle_Saldo", "Saldo"))
            oDetalle.Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Unitario"))
            oDetalle.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
            oDetalle.Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
            oDetalle.Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
            oDetalle.Selected(New TField("A", "Detalle_Gasto_Monto", "Gasto_Monto"))
            oDetalle.Selected(New TField("A", "Detalle_Puntaje", "Puntaje"))
            oDetalle.Selected(New TField("A", "Detalle_Total", "Total"))
            oDetalle.Selected(New TField("A", "Detalle_AcumMonedero", "AcumMonedero"))
            oDetalle.Selected(New TField("A", "Detalle_PorcMonedero", "PorcMonedero"))
            oDetalle.Selected(New TField("A", "Detalle_Regalo", "Regalo"))
            oDetalle.Selected(New TField("A", "Detalle_Costo_Unitario_Dolar", "Costo_Unitario_Dolar"))
            oDetalle.Selected(New TField("A", "Detalle_Tipo_Cambio", "Tipo_Cambio"))
            oDetalle.Selected(New TField("B", "Articulo_Aplica_Lote"))
            oDetalle.Selected(New TField("B", "Articulo_Decimales"))

            ' Only this source table differs from the Ticket_ reader; Articulo_Info is joined the
            ' same way.
            oDetalle.From(New TFrom("Factura_Detalle", "A", True))
            oDetalle.From(New TFrom("Articulo_Info", "B", True))

            oDetalle.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oDetalle.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oDetalle.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oDetalle.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oDetalle.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            oDetalle.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oDetalle.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' With the check on, Detalle_Cantidad must exceed Detalle_Saldo, so lines with nothing
            ' left to return are left out of the historic result as well.
            If pVerficaSaldo Then
                oDetalle.Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Saldo"))
            End If

            If oDetalle.Open Then
                ' Because this table is also named Detalle, the table name alone does not show
                ' whether the rows came from Ticket_Detalle or Factura_Detalle.
                oDetalle.Data.TableName = "Detalle"
                Return oDetalle.Data
            Else
                Metodos.Save_Msg(Me, oDetalle.MSG_Error, "Consultar_Detalle_Historico")
                _MsgError = oDetalle.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            ' As in the other readers, an exception is logged under ex.Source and leaves the
            ' message in _MsgError for the caller to show after receiving Nothing.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function
End Class
