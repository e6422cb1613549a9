' Writes the header of a return document inside the current transaction and queues the matching
' wallet adjustment. A document number is either drawn from the cash register's return counter or
' taken from the header row. A Ticket_Encabezado row is then inserted with its amount columns
' negated, followed by a Ticket_Cola_Acumulados row that links the return to the original invoice.
' Data comes from the first row of the "Encabezado" and "Devolucion" tables in _Data, and the
' chosen id and document type are kept in _Dev_Id and _TipoDoc_Id. Errors are reported through
' _MsgError and a False result, not thrown to the caller.
Imports System.Math
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Inventario

Partial Public Class TDevolucion
   Inherits TManagerTable
    ''' <summary>
    ''' Returns True only when both inserts succeed. Both the Encabezado and Devolucion tables must
    ''' hold at least one row, because Rows.Item(0) throws on an empty table; the outer Catch turns
    ''' that into a False result.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Try
            ' One builder is bound to the connection of _Transaccion and reused for both inserts,
            ' so they run on the same connection.
            Dim SQL As New TInsert(_Transaccion.Conexion)
            Dim rwEnca As DataRow = _Data.Tables("Encabezado").Rows.Item(0)


            ' A Factura_Id of -1 means the header has no number yet. The next number is taken from
            ' the register's return counter, so a counter of 41 gives _Dev_Id 42, and the counter
            ' is then saved as 42.
            If rwEnca("Factura_Id") = -1 Then
                _Caja.Col.Emp_Id = rwEnca("Emp_Id")
                _Caja.Col.Suc_Id = rwEnca("Suc_Id")
                _Caja.Col.Caja_Id = rwEnca("Caja_Id")
                ' ListKey loads the register row selected by Emp_Id, Suc_Id and Caja_Id. Without
                ' it the counter would be read from stale values. A failure is thrown so the outer
                ' Catch reports it.
                If Not _Caja.ListKey() Then Throw New Exception(_Caja.MSG_Error)
                _Dev_Id = _Caja.Col.Devolucion + 1
                _TipoDoc_Id = 5 'Devolucion Directa

                ' The counter is incremented and persisted before the header insert, so the number
                ' is already consumed when the insert runs.
                _Caja.Col.Devolucion += 1
                If Not Modificar_Consecutivo_Devolucion() Then Throw New Exception(_MsgError)

            Else
                ' With an existing id, both the id and the document type are used exactly as they
                ' appear in the row.
                _Dev_Id = rwEnca("Factura_Id")
                _TipoDoc_Id = rwEnca("TipoDoc_id")
            End If


            SQL.Table = "Ticket_Encabezado"
            SQL.Into("Emp_Id", rwEnca("Emp_Id"))
            SQL.Into("TipoDoc_id", _TipoDoc_Id)
            SQL.Into("Suc_Id", rwEnca("Suc_Id"))
            SQL.Into("Caja_Id", rwEnca("Caja_Id"))
            SQL.Into("Factura_Id", _Dev_Id)
            ' Tipo_Id receives the same value as TipoDoc_id.
            SQL.Into("Tipo_Id", _TipoDoc_Id)
            SQL.Into("SubDoc_id", rwEnca("SubDoc_id"))
            SQL.Into("Bodega_Id", rwEnca("Bodega_Id"))
            SQL.Into("Cliente_Id", rwEnca("Cliente_Id"))
            SQL.Into("Factura_Cliente", rwEnca("Cliente"))
            SQL.Into("Factura_Cliente_Telefono", rwEnca("Cliente_Telefono"))
            SQL.Into("Factura_Cliente_Direccion", rwEnca("Cliente_Direccion"))
            SQL.Into("Factura_Cliente_Cedula", rwEnca("Cliente_Cedula"))
            SQL.Into("Factura_Cliente_Plazo", rwEnca("Cliente_Plazo"))
            SQL.Into("Factura_Cliente_Precio", rwEnca("Cliente_Precio"))
            SQL.Into("Factura_Cliente_DUI", rwEnca("Cliente_DUI"))
            SQL.Into("Afiliado_Id", rwEnca("Afiliado_Id"))
            SQL.Into("Factura_Afiliado", rwEnca("Afiliado"))
            SQL.Into("Factura_Afiliado_CodigoInterno", rwEnca("Afiliado_CodigoInterno"))
            SQL.Into("Factura_Afiliado_Parentesco", rwEnca("Afiliado_Parentesco"))
            SQL.Into("Operacion_id", rwEnca("Operacion_id"))
            SQL.Into("Cierre_id", rwEnca("Cierre_id"))
            SQL.Into("Usuario_Id", rwEnca("Usuario_Id"))
            SQL.Into("Factura_Usuario", rwEnca("Usuario"))
            SQL.Into("Vendedor_Id", rwEnca("Vendedor_Id"))
            SQL.Into("Factura_Vendedor", rwEnca("Vendedor"))
            ' The date comes from _Cols.Fecha, not from the header row.
            SQL.Into("Factura_Fecha", _Cols.Fecha)
            ' Quantities and amounts are negated so the return offsets the sale: a Total of 150.00
            ' is stored as -150.00. Percentages, payment-method columns, identifiers and texts are
            ' copied with their sign unchanged.
            SQL.Into("Factura_Articulos", rwEnca("Articulos") * -1)
            SQL.Into("Factura_Puntos", rwEnca("Puntos") * -1)
            SQL.Into("Factura_Costo", rwEnca("Costo") * -1)
            SQL.Into("Factura_Costo_Dolar", rwEnca("Costo_Dolar") * -1)
            SQL.Into("Factura_Exento", rwEnca("Exento") * -1)
            SQL.Into("Factura_Exento_Bruto", rwEnca("Exento_Bruto") * -1)
            SQL.Into("Factura_Gravado", rwEnca("Gravado") * -1)
            SQL.Into("Factura_Gravado_Bruto", rwEnca("Gravado_Bruto") * -1)
            SQL.Into("Factura_Subtotal", rwEnca("Subtotal") * -1)
            SQL.Into("Factura_Descuento", rwEnca("Descuento") * -1)
            ' An optional column is wrapped in a Try with an empty Catch. If the column is missing
            ' from the Encabezado table, reading it throws and the field is left out of the
            ' insert. Fields already added earlier in the same block stay in the insert.
            Try
                SQL.Into("Factura_Descuento_Gravado", rwEnca("Descuento_Gravado") * -1)
                SQL.Into("Factura_Descuento_Exento", rwEnca("Descuento_Exento") * -1)
            Catch ex As Exception

            End Try
            SQL.Into("Factura_Impuesto", rwEnca("Impuesto") * -1)
            SQL.Into("Factura_Gasto", rwEnca("Gasto") * -1)
            SQL.Into("Factura_Servicios", rwEnca("Servicios") * -1)
            SQL.Into("Factura_Total_Sin_Redondeo", rwEnca("Total_Sin_Redondeo") * -1)
            SQL.Into("Factura_Total", rwEnca("Total") * -1)
            SQL.Into("Factura_Saldo", rwEnca("Saldo") * -1)
            SQL.Into("Factura_Porc_Desc_Global", rwEnca("Porcentaje_Descuento_Global"))
            SQL.Into("Factura_AcumMonedero", rwEnca("AcumMonedero") * -1)
            SQL.Into("MonederoTarj_id", rwEnca("MonederoTarj_id"))
            SQL.Into("Factura_OnLine", rwEnca("OnLine"))
            SQL.Into("Factura_FP_Efectivo", rwEnca("FP_Efectivo"))
            SQL.Into("Factura_FP_Tarjeta", rwEnca("FP_Tarjeta"))
            SQL.Into("Factura_FP_Cheque", rwEnca("FP_Cheque"))
            SQL.Into("Factura_FP_Monedero", rwEnca("FP_Monedero"))
            SQL.Into("Factura_FP_NotaCredito", rwEnca("FP_NotaCredito"))
            SQL.Into("Factura_FP_Cupon", rwEnca("FP_Cupon"))
            SQL.Into("Factura_FP_Puntos", rwEnca("FP_Puntos"))
            SQL.Into("Factura_Origen", rwEnca("Factura_Origen"))
            ' A return header is always written as not Cedi and with PreFactura_id 0.
            SQL.Into("Factura_Cedi", False)
            SQL.Into("PreFactura_id", 0)
            SQL.Into("Factura_Redondeo", rwEnca("Redondeo") * -1)
            SQL.Into("Factura_Cambio_Efectivo", rwEnca("Factura_Cambio_Efectivo"))
            Try
                SQL.Into("Factura_Devolucion_Efectivo", rwEnca("Factura_Devolucion_Efectivo"))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Nota_Encabezado", rwEnca("Nota_Encabezado"))
                SQL.Into("Factura_Nota_Pie", rwEnca("Nota_Pie"))
            Catch ex As Exception

            End Try
            SQL.Into("Factura_Unidad_Simbolo", rwEnca("Unidad_Simbolo"))
            Try

                SQL.Into("Factura_Clase", rwEnca("Factura_Clase"))
            Catch ex As Exception

            End Try
            SQL.Into("Factura_Numero", rwEnca("Factura_Numero"))
            SQL.Into("Serie_id", rwEnca("Serie_id"))
            SQL.Into("Resolucion_id", rwEnca("Resolucion_id"))
            SQL.Into("Resolucion_Fecha", rwEnca("Resolucion_Fecha"))
            SQL.Into("Resolucion_Doc_Inicio", rwEnca("Resolucion_Doc_Inicio"))
            SQL.Into("Resolucion_Doc_Final", rwEnca("Resolucion_Doc_Final"))
            SQL.Into("Resolucion_Tipo_Comprobante_FE", rwEnca("Resolucion_Tipo_Comprobante_FE"))
            SQL.Into("Identificacion_Id", rwEnca("Identificacion_Id"))
            SQL.Into("Identificacion_Nombre", rwEnca("Identificacion_Nombre"))
            SQL.Into("Identificacion_Direccion", rwEnca("Identificacion_Direccion"))
            SQL.Into("Identificacion_Correo", rwEnca("Identificacion_Correo"))
            SQL.Into("Factura_Estado", rwEnca("Estado"))
            SQL.Into("Factura_Descuento_FP", rwEnca("Descuento_FP"))
            SQL.Into("Factura_Descuento_Tarjeta_FP", rwEnca("Descuento_Tarjeta_FP"))
            SQL.Into("Factura_Numero_CAI", rwEnca("Factura_Numero_CAI"))
            SQL.Into("Resolucion_Fec_Vencimiento", rwEnca("Resolucion_Fec_Vencimiento"))
            SQL.Into("Marca_Comercial_Id", rwEnca("Marca_Comercial_Id"))
            '******************* Datos Tipo Factura Electronica *************************
            Try
                ' IIf evaluates both branches, so the column is read either way. A DBNull value is
                ' replaced by an empty string, and the numeric columns below use 0 instead.
                SQL.Into("SubDoc_Tipo_Consecutivo", IIf(IsDBNull(rwEnca("SubDoc_Tipo_Consecutivo")), String.Empty, rwEnca("SubDoc_Tipo_Consecutivo")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Num_Contingencia", IIf(IsDBNull(rwEnca("Factura_Num_Contingencia")), 0, rwEnca("Factura_Num_Contingencia")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Folio_Electronico", IIf(IsDBNull(rwEnca("Factura_Folio_Electronico")), String.Empty, rwEnca("Factura_Folio_Electronico")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Clave_Numerica", IIf(IsDBNull(rwEnca("Factura_Clave_Numerica")), String.Empty, rwEnca("Factura_Clave_Numerica")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_FE_IdOrigen", IIf(IsDBNull(rwEnca("Factura_FE_IdOrigen")), 0, rwEnca("Factura_FE_IdOrigen")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Formato_Extranjero", IIf(IsDBNull(rwEnca("Factura_Formato_Extranjero")), 0, rwEnca("Factura_Formato_Extranjero")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Formato_Id_Identificacion", IIf(IsDBNull(rwEnca("Tipo_Identificacion")), String.Empty, rwEnca("Tipo_Identificacion")))
            Catch ex As Exception
            End Try
            Try
                SQL.Into("Factura_Correo", IIf(IsDBNull(rwEnca("Factura_Correo")), String.Empty, rwEnca("Factura_Correo")))
            Catch ex As Exception
            End Try
            ' If Factura_Exonera_Fecha is missing, the type, document number and name have already
            ' been added to the insert, but the date and percentage are skipped.
            Try
                SQL.Into("Factura_Exonera_Tipo", IIf(IsDBNull(rwEnca("Factura_Exonera_Tipo")), "", rwEnca("Factura_Exonera_Tipo")))
                SQL.Into("Factura_Exonera_NumDoc", IIf(IsDBNull(rwEnca("Factura_Exonera_NumDoc")), "", rwEnca("Factura_Exonera_NumDoc")))
                SQL.Into("Factura_Exonera_Nombre", IIf(IsDBNull(rwEnca("Factura_Exonera_Nombre")), "", rwEnca("Factura_Exonera_Nombre")))
                ' A DBNull exemption date is replaced by a fixed literal date so the column always
                ' gets a value.
                SQL.Into("Factura_Exonera_Fecha", IIf(IsDBNull(rwEnca("Factura_Exonera_Fecha")), #01/01/1900#, rwEnca("Factura_Exonera_Fecha")))
                SQL.Into("Factura_Exonera_Porcentaje", IIf(IsDBNull(rwEnca("Factura_Exonera_Porcentaje")), 0, rwEnca("Factura_Exonera_Porcentaje")))
            Catch ex As Exception

            End Try
            SQL.Into("Factura_Numero_Acceso", rwEnca("Factura_Numero_Acceso"))
            SQL.Into("Factura_Autorizacion_DTE", rwEnca("Factura_Autorizacion_DTE"))
            '***** Retencion y Percepcion *****
            Try
                SQL.Into("Factura_Porc_Retencion", rwEnca("Porc_Retencion"))
                ' Abs before negating makes the stored amount negative whatever sign the row
                ' holds, so 12.5 and -12.5 both become -12.5. A plain negation, as used above,
                ' would turn -12.5 into 12.5.
                SQL.Into("Factura_Monto_Retencion", Abs(rwEnca("Monto_Retencion")) * -1)
                SQL.Into("Factura_Porc_Percepcion", rwEnca("Porc_Percepcion"))
                SQL.Into("Factura_Monto_Percepcion", Abs(rwEnca("Monto_Percepcion")) * -1)
            Catch ex As Exception

            End Try

            Try
                SQL.Into("Nivel1_Id", rwEnca("Nivel1_Id"))
                SQL.Into("Nivel2_Id", rwEnca("Nivel2_Id"))
                SQL.Into("Identificacion_Correo_CC", rwEnca("Identificacion_Correo_CC"))
                SQL.Into("Actividad_Economica", rwEnca("Actividad_Economica"))
            Catch ex As Exception

            End Try
            ' The client phone is written here to its own column in addition to
            ' Factura_Cliente_Telefono.
            SQL.Into("Cliente_Telefono", rwEnca("Cliente_Telefono"))
            SQL.Into("Cliente_Registro", rwEnca("Cliente_Registro"))
            ' The failure message adds the generated SQL text after the builder's error, to help
            ' trace which values failed.
            If Not SQL.Execute Then

                _MsgError = "Encabezado " & SQL.MSG_Error & SQL.SQL
                Return False
            End If

            ' The Devolucion row holds the reference to the original invoice used in the queue
            ' entry below.
            Dim rwdev As DataRow = _Data.Tables("Devolucion").Rows.Item(0)

            ' Clear empties the builder so the second insert starts without the header columns.
            SQL.Clear()
            '***** Se ajustan los Puntos y Acumulados del Monedero ******
            SQL.Table = "Ticket_Cola_Acumulados"
            ' The queue row carries the return's own keys: register, _Dev_Id, _TipoDoc_Id and
            ' closing.
            SQL.Into("Emp_Id", rwEnca("Emp_Id"))
            SQL.Into("Suc_Id", rwEnca("Suc_Id"))
            SQL.Into("Caja_Id", rwEnca("Caja_Id"))

            SQL.Into("Factura_Id", _Dev_Id)
            SQL.Into("Factura_Tipo", _TipoDoc_Id)
            SQL.Into("Cierre_Id", rwEnca("Cierre_Id"))

            ' The entry is inserted with Factura_Aplicada set to False.
            SQL.Into("Factura_Aplicada", False)

            ' TipoDoc_Factura, Suc_Factura, Caja_Factura and Documento_Id point to the original
            ' invoice, taken from the Devolucion row.
            SQL.Into("TipoDoc_Factura", rwdev("TipoDoc_Factura"))
            SQL.Into("Suc_Factura", rwdev("Suc_Factura"))
            SQL.Into("Caja_Factura", rwdev("Caja_Factura"))

            SQL.Into("Documento_Id", rwdev("Factura_Id"))


            SQL.Into("Factura_Fecha", _Cols.Fecha)

            ' The wallet card id is copied from the header row, so the queued entry refers to the
            ' same card as the return.
            SQL.Into("MonederoTarj_id", rwEnca("MonederoTarj_id"))

            ' If this insert fails, the header insert above has already run. Undoing it is left to
            ' whoever controls _Transaccion.
            If Not SQL.Execute Then
                _MsgError = SQL.MSG_Error
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Save_Msg receives the exception before _MsgError is set to its message with the
            ' "Encabezado " prefix.
            Save_Msg(ex)
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try

    End Function
End Class
