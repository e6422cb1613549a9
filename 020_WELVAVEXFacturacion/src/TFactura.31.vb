' Each private loader here runs one query on the connection of the current transaction and returns
' the rows for a single document. Every query is filtered by the five-part key held in _Cols:
' company, document type, branch, till and number. Most loaders take pBuscar_Histo to choose
' between a Factura_ table and a Ticket_ table that hold the same kind of row; the sponsor-coupon
' loader has no such choice. A loader names the result table and hands it back through its ByRef
' parameter, returning True only when the query opens. On an exception it stores the message in
' _MsgError, returns False, and leaves the parameter as the caller passed it.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad

Partial Public Class TFactura
    Inherits TManagerTable

#Region "Atributos"
#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Loads the free-text observations of the document. True reads Factura_Detalle_Observacion and
    ''' False reads Ticket_Detalle_Observacion. The fields are not qualified with an alias, unlike
    ''' in the other loaders, so any joins added here would need qualified names.
    ''' </summary>
    Private Function Cargar_Observaciones(ByVal pBuscar_Histo As Boolean, ByRef pDtObservaciones As DataTable) As Boolean
        Try
            ' The query is built on _Transaccion.Conexion, so _Transaccion and _Cols must both be
            ' set before any of these loaders is called.
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            Consulta.Selected(New TField("Emp_Id"))
            Consulta.Selected(New TField("TipoDoc_Id"))
            Consulta.Selected(New TField("Suc_Id"))
            Consulta.Selected(New TField("Caja_Id"))
            Consulta.Selected(New TField("Factura_Id"))
            Consulta.Selected(New TField("Observ_Id"))
            Consulta.Selected(New TField("FacObs_Valor"))
            Consulta.Selected(New TField("FacObs_Fec_Actualizacion"))
            ' Only the source table changes with pBuscar_Histo. The selected columns and filters
            ' are identical for both tables, so both must carry a Factura_Id column.
            If pBuscar_Histo Then
                Consulta.From(New TFrom("Factura_Detalle_Observacion", True))
            Else
                Consulta.From(New TFrom("Ticket_Detalle_Observacion", True))
            End If

            ' These five equality filters are the document key. Each loader also selects the key
            ' columns, so rows from different loaders can be matched back to the same document.
            Consulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            Consulta.Where(New TField("TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
            Consulta.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            Consulta.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            Consulta.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

            ' When Open returns False without throwing, this code does not write _MsgError, so a
            ' caller may read a message left over from an earlier failure.
            If Consulta.Open Then
                ' Gives the table a fixed name, which callers can use to tell it apart from the
                ' tables the other loaders return.
                Consulta.Data.TableName = "Observaciones"
                pDtObservaciones = Consulta.Data
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Has no pBuscar_Histo parameter and always reads
    ''' Factura_Detalle_Promocion_Patrocinador_Cupon, so it runs the same query for a ticket and for
    ''' an invoice.
    ''' </summary>
    Private Function Cargar_Cupones_Patrocinador(ByRef pDtCuponesPatrocinador As DataTable) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            With Consulta
                .Selected(New TField("FDPPC", "Emp_Id"))
                .Selected(New TField("FDPPC", "TipoDoc_Id"))
                .Selected(New TField("FDPPC", "Suc_Id"))
                .Selected(New TField("FDPPC", "Caja_Id"))
                .Selected(New TField("FDPPC", "Factura_Id"))
                ' Aliases replace the long Promocion_Patrocinador_ prefixes, so consumers read
                ' Cupon_Numero and Cupon_Estado rather than the stored column names.
                .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Numero", "Cupon_Numero"))
                .Selected(New TField("FDPPC", "Promocion_Patrocinador_Cupon_Estado", "Cupon_Estado"))
                .From(New TFrom("Factura_Detalle_Promocion_Patrocinador_Cupon", "FDPPC", True))

                .Where(New TField("FDPPC", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("FDPPC", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
                .Where(New TField("FDPPC", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("FDPPC", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                ' The filter names the real column under the FDPPC alias. The column aliases set
                ' in Selected only rename output and are not used here.
                .Where(New TField("FDPPC", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                If .Open Then
                    .Data.TableName = "CuponesPatrocinador"
                    pDtCuponesPatrocinador = .Data
                    Return True
                Else
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the payment lines of the document. The ticket and invoice tables name the
    ''' document-number column differently, so the select and the filter each branch on
    ''' pBuscar_Histo.
    ''' </summary>
    Private Function Cargar_Forma_Pago(ByVal pBuscar_Histo As Boolean, ByRef pDtFormaPago As DataTable) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                ' Ticket_Forma_Pago keys on Ticket_Id, and it is aliased to Factura_Id so both
                ' sources yield the same column set. For example, with False and ticket 120, the
                ' row comes back with Factura_Id = 120.
                If pBuscar_Histo Then
                    .Selected(New TField("A", "Factura_Id"))
                Else
                    .Selected(New TField("A", "Ticket_Id", "Factura_Id"))
                End If
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "Pago_Id"))
                .Selected(New TField("A", "Pago_Fecha"))
                ' The Pago_ prefixes are dropped, so consumers must use Numero, Descripcion,
                ' Aprovacion and Total. The Aprovacion spelling matches the stored column
                ' Pago_Aprovacion.
                .Selected(New TField("A", "Pago_Numero", "Numero"))
                .Selected(New TField("A", "Pago_Descripcion", "Descripcion"))
                .Selected(New TField("A", "Pago_Aprovacion", "Aprovacion"))
                .Selected(New TField("A", "Moneda_Id"))
                .Selected(New TField("A", "Banco_Id"))
                .Selected(New TField("A", "MonederoTarj_Id"))
                .Selected(New TField("A", "Tarjeta_id"))
                .Selected(New TField("A", "Pago_Total", "Total"))
                .Selected(New TField("A", "Autorizador_Id"))
                .Selected(New TField("A", "Tarjeta_Impuesto"))

                If pBuscar_Histo Then
                    .From(New TFrom("Factura_Forma_Pago", "A", True))
                Else
                    .From(New TFrom("Ticket_Forma_Pago", "A", True))
                End If

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))

                ' The filter must name the physical column, which is Ticket_Id for tickets,
                ' because the alias exists only in the output. _Cols.Factura_Id holds the ticket
                ' number in that case.
                If pBuscar_Histo Then
                    .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
                Else
                    .Where(New TField("A", "Ticket_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
                End If

                If .Open Then
                    .Data.TableName = "FormaPago"
                    pDtFormaPago = .Data
                    Return True
                Else
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the promotions applied to the document's lines. The parameter is named
    ''' pDtPromocionVolumen, but the returned table is named Promocion.
    ''' </summary>
    Private Function Cargar_Promocion(ByVal pBuscar_Histo As Boolean, ByRef pDtPromocionVolumen As DataTable) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                ' Detalle_Id and Articulo_Id tie each promotion row to a line and article, so a
                ' single document can return several rows, one per promoted line.
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))

                .Selected(New TField("A", "Promocion_Tipo"))
                .Selected(New TField("A", "Promocion_Id"))
                .Selected(New TField("A", "Promocion_Nombre"))
                .Selected(New TField("A", "Promocion_Precio"))
                ' Promocion_Precio and Promocion_Cantidad are returned exactly as stored. No price
                ' or quantity is worked out here.
                .Selected(New TField("A", "Promocion_Cantidad"))

                If pBuscar_Histo Then
                    .From(New TFrom("Factura_Detalle_Promocion", "A", True))
                Else
                    .From(New TFrom("Ticket_Detalle_Promocion", "A", True))
                End If

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                If .Open Then
                    .Data.TableName = "Promocion"
                    pDtPromocionVolumen = .Data
                    Return True
                Else
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the laboratory discounts of the document from the invoice or ticket table, chosen by
    ''' pBuscar_Histo. The result is named Laboratorio.
    ''' </summary>
    Private Function Cargar_Descuentos_Laboratorio(ByVal pBuscar_Histo As Boolean, ByRef pDtDescLab As DataTable) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Laboratorio_Descuento_Venta_Id"))
                ' Unlike the promotion and coupon loaders, this one selects no Detalle_Id or
                ' Articulo_Id. The amounts therefore come back per discount entry, not per line.
                .Selected(New TField("A", "Laboratorio_Monto"))
                ' Cliente_Id is returned as stored in each row. It is not compared with any value
                ' in _Cols.
                .Selected(New TField("A", "Cliente_Id"))

                If pBuscar_Histo Then
                    .From(New TFrom("Factura_Detalle_Laboratorio_Descuento", "A", True))
                Else
                    .From(New TFrom("Ticket_Detalle_Laboratorio_Descuento", "A", True))
                End If

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                If .Open Then
                    .Data.TableName = "Laboratorio"
                    pDtDescLab = .Data
                    Return True
                Else
                    Return False
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the discount coupons applied to the document's lines, from Factura_Detalle_Cupon or
    ''' Ticket_Detalle_Cupon. The result is named CuponDescuento.
    ''' </summary>
    Private Function Cargar_Cupones_Descuentos(ByVal pBuscar_Histo As Boolean, ByRef pDtCuponesDescuento As DataTable) As Boolean
        Try
            Dim Consulta As New TQuery(Me._Transaccion.Conexion)

            With Consulta
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("A", "Promocion_Cupon_Id"))
                .Selected(New TField("A", "Promocion_Nombre"))
                .Selected(New TField("A", "Promocion_Cupon_Tipo"))
                ' The descriptive columns (type, discount, percentage, amount, base pieces,
                ' uncharged pieces) and the per-line Detalle_Cupon_Monto are all copied unchanged.
                ' No figure is computed in this query.
                .Selected(New TField("A", "Promocion_Cupon_Descuento"))
                .Selected(New TField("A", "Promocion_Cupon_Porcentaje"))
                .Selected(New TField("A", "Promocion_Cupon_Monto"))
                .Selected(New TField("A", "Promocion_Cupon_Piezas_Base"))
                .Selected(New TField("A", "Promocion_Cupon_Piezas_Nocobradas"))
                .Selected(New TField("A", "Detalle_Cupon_Monto"))
                If pBuscar_Histo Then
                    .From(New TFrom("Factura_Detalle_Cupon", "A", True))
                Else
                    .From(New TFrom("Ticket_Detalle_Cupon", "A", True))
                End If

                ' The filter uses Factura_Id for both tables, unlike Cargar_Forma_Pago, so
                ' Ticket_Detalle_Cupon must also name its number column Factura_Id.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))

                ' Returns True even when no rows match. An empty but named table therefore means
                ' the document has no coupons, while False means the query failed.
                If .Open Then
                    .Data.TableName = "CuponDescuento"
                    pDtCuponesDescuento = .Data
                    Return True
                Else
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
