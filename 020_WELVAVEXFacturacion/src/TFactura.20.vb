' Copies the invoice header in row 0 of the "Encabezado" table in _Data into Ticket_Encabezado,
' then adds a row for the same invoice to Ticket_Cola_Acumulados. Both inserts run through one
' TInsert bound to _Transaccion.Conexion, which is cleared between them. Most columns come
' straight from the row, but the invoice date comes from _Cols.Fecha, and several nullable columns
' are given defaults. Many optional columns sit in their own Try blocks, so a missing source
' column skips that column instead of failing the whole header. Failure is reported only by
' returning False with _MsgError set, and nothing here commits or rolls back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Reglas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.SegOperacion
Imports WELVAVEX.Cajas
Imports WELVAVEX.TiposDeCambio
Imports WELVAVEX.Seguros

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable



    ''' <summary>
    ''' Inserta el encabezado de la factura
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        ' Any exception not swallowed by the inner Try blocks reaches the outer Catch, which
        ' returns False with the message prefixed "Encabezado ".
        Try
            ' Datos de la Cabecera
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            ' Only the first row is read. If the "Encabezado" table is missing or empty, this line
            ' throws, and the outer Catch turns that into False before anything is inserted.
            Dim rowE As DataRow = _Data.Tables("Encabezado").Rows(0)

            With oInsert
                ' Every Into below adds one target column, and nothing reaches the database until
                ' Execute runs.
                .Table = "Ticket_Encabezado"
                .Into("Emp_Id", New TValue(rowE("Emp_Id")))
                .Into("TipoDoc_id", New TValue(rowE("TipoDoc_id")))
                .Into("Suc_Id", New TValue(rowE("Suc_Id")))
                .Into("Caja_Id", New TValue(rowE("Caja_Id")))
                .Into("Factura_Id", New TValue(rowE("Factura_Id")))
                .Into("Tipo_Id", New TValue(rowE("Tipo_Id")))
                .Into("SubDoc_id", New TValue(rowE("SubDoc_id")))
                .Into("Bodega_Id", New TValue(rowE("Bodega_Id")))
                .Into("Cliente_Id", New TValue(rowE("Cliente_Id")))
                ' Source and target names often differ, as here, where row column "Cliente" feeds
                ' Factura_Cliente. Columns outside an inner Try are required: if the row lacks
                ' one, the DataRow indexer throws and the whole header fails.
                .Into("Factura_Cliente", New TValue(rowE("Cliente")))
                .Into("Factura_Cliente_Telefono", New TValue(rowE("Factura_Cliente_Telefono")))
                .Into("Factura_Cliente_Direccion", New TValue(rowE("Cliente_Direccion")))
                .Into("Factura_Cliente_Cedula", New TValue(rowE("Cliente_Cedula")))
                .Into("Factura_Cliente_Plazo", New TValue(rowE("Cliente_Plazo")))
                .Into("Factura_Cliente_Precio", New TValue(rowE("Cliente_Precio")))
                .Into("Factura_Cliente_DUI", New TValue(rowE("Cliente_DUI")))
                .Into("Afiliado_Id", New TValue(rowE("Afiliado_Id")))
                .Into("Factura_Afiliado", New TValue(rowE("Afiliado")))
                .Into("Factura_Afiliado_CodigoInterno", New TValue(rowE("Afiliado_CodigoInterno")))
                .Into("Factura_Afiliado_Parentesco", New TValue(rowE("Afiliado_Parentesco")))
                .Into("Operacion_id", New TValue(rowE("Operacion_id")))
                .Into("Cierre_id", New TValue(rowE("Cierre_id")))
                .Into("Usuario_Id", New TValue(rowE("Usuario_Id")))
                .Into("Factura_Usuario", New TValue(rowE("Usuario")))
                .Into("Vendedor_Id", New TValue(rowE("Vendedor_Id")))
                .Into("Factura_Vendedor", New TValue(rowE("Vendedor")))
                ' The date comes from _Cols.Fecha, not from the row. The queue insert uses the
                ' same value, so both rows carry the same date.
                .Into("Factura_Fecha", New TValue(Me._Cols.Fecha))
                .Into("Factura_Articulos", New TValue(rowE("Articulos")))
                .Into("Factura_Puntos", New TValue(rowE("Puntos")))

                '''''''''''''''''''  Campos del Costo y su aplicacion 10/Agosto/2018 '''''''''''''''''''

                .Into("Factura_Costo", New TValue(rowE("Costo")))
                .Into("Factura_Costo_Dolar", New TValue(rowE("Costo_Dolar")))

                '''''''''''''''''''  Aplicaciones del IVA  10/Ago/2018 '''''''''''''''''''

                .Into("Factura_Exento", New TValue(rowE("Exento")))
                .Into("Factura_Exento_Bruto", New TValue(rowE("Exento_Bruto")))
                .Into("Factura_Gravado", New TValue(rowE("Gravado")))
                .Into("Factura_Gravado_Bruto", New TValue(rowE("Gravado_Bruto")))
                .Into("Factura_Subtotal", New TValue(rowE("Subtotal")))


                .Into("Factura_Nota_Pie", New TValue(rowE("Nota_Pie")))
                .Into("Factura_Nota_Encabezado", New TValue(rowE("Nota_Encabezado")))
                'Polizas
                .Into("Factura_Servicios", New TValue(rowE("Servicios")))
                'Polizas

                .Into("Cliente_Telefono", New TValue(rowE("Cliente_Telefono")))
                .Into("Cliente_Registro", New TValue(rowE("Cliente_Registro")))
                Try
                    ' Wrapped so that a row without Costo_Bonificacion still inserts, just without
                    ' this column.
                    .Into("Factura_Costo_Bonificacion", New TValue(rowE("Costo_Bonificacion")))  ' Actualmente unicamente se aplica a productos que descuentan las cantidad a vender desde la bodega
                Catch ex As Exception

                End Try

                .Into("Factura_Descuento", New TValue(rowE("Descuento")))
                Try
                    ' Both discount columns share one Try. If Descuento_Gravado is missing,
                    ' Descuento_Exento is skipped too. If only Descuento_Exento is missing, the
                    ' gravado column is still added.
                    .Into("Factura_Descuento_Gravado", New TValue(rowE("Descuento_Gravado")))
                    .Into("Factura_Descuento_Exento", New TValue(rowE("Descuento_Exento")))
                Catch ex As Exception

                End Try

                ' Tax, rounding, expense and totals are copied as computed elsewhere, and no
                ' arithmetic happens here. The amount before rounding and the final total are
                ' stored side by side.
                .Into("Factura_Impuesto", New TValue(rowE("Impuesto")))
                .Into("Factura_Redondeo", New TValue(rowE("Redondeo")))
                .Into("Factura_Gasto", New TValue(rowE("Gasto")))
                .Into("Factura_Total_Sin_Redondeo", New TValue(rowE("Total_Sin_Redondeo")))
                .Into("Factura_Total", New TValue(rowE("Total")))
                .Into("Factura_Saldo", New TValue(rowE("Saldo")))  'FAC-NOTA-CREDITO
                .Into("Factura_Porc_Desc_Global", New TValue(rowE("Porcentaje_Descuento_Global")))

                '''''''''''''''''''  Estas líneas no existen en Facturacion Simple/Examen  '''''''''''''''''''
                .Into("MonederoTarj_id", New TValue(rowE("MonederoTarj_id")))
                ' These payment-method amounts are required columns; a missing one fails the
                ' header through the outer Catch.
                .Into("Factura_OnLine", New TValue(rowE("OnLine")))
                .Into("Factura_FP_Efectivo", New TValue(rowE("FP_Efectivo")))
                .Into("Factura_FP_Tarjeta", New TValue(rowE("FP_Tarjeta")))
                .Into("Factura_FP_Cheque", New TValue(rowE("FP_Cheque")))

                .Into("Factura_FP_Monedero", New TValue(rowE("FP_Monedero")))
                .Into("Factura_FP_NotaCredito", New TValue(rowE("FP_NotaCredito")))
                .Into("Factura_FP_Cupon", New TValue(rowE("FP_Cupon")))
                .Into("Factura_FP_Puntos", New TValue(rowE("FP_Puntos")))
                .Into("Factura_FP_CoPago", New TValue(rowE("FP_CoPago")))
                .Into("Factura_Cedi", New TValue(rowE("Factura_Cedi")))
                .Into("PreFactura_id", New TValue(rowE("PreFactura_id")))
                .Into("CF_Tarjeta_Id", New TValue(rowE("CF_Tarjeta_Id")))

                .Into("Factura_Cambio_Efectivo", New TValue(rowE("Factura_Cambio_Efectivo")))

                Try
                    ' A DBNull apartado amount is stored as 0. A row with no FP_Apartado column at
                    ' all throws inside this Try, and the column is left out.
                    .Into("Factura_FP_Apartado", New TValue(IIf(IsDBNull(rowE("FP_Apartado")), 0, rowE("FP_Apartado"))))
                Catch ex As Exception

                End Try
                Try
                    ' Accumulated wallet points are stored only when the row has a
                    ' MonederoTarj_id. For example, id "X" with AcumMonedero 15 stores 15, and an
                    ' empty id stores 0.
                    If rowE("MonederoTarj_id") <> "" Then
                        .Into("Factura_AcumMonedero", New TValue(rowE("AcumMonedero")))
                    Else
                        .Into("Factura_AcumMonedero", New TValue(0))
                    End If
                Catch ex As Exception
                    ' If reading or comparing MonederoTarj_id or AcumMonedero throws, the column
                    ' is still written, as 0, so Factura_AcumMonedero is always present in the
                    ' insert.
                    .Into("Factura_AcumMonedero", New TValue(0))
                End Try
                Try
                    ' Optional: without a Factura_Origen column in the row, the target column is
                    ' simply not set.
                    .Into("Factura_Origen", New TValue(rowE("Factura_Origen")))
                Catch ex As Exception
                End Try

                .Into("Factura_Unidad_Simbolo", New TValue(rowE("Unidad_Simbolo")))

                Try
                    .Into("Factura_Clase", New TValue(rowE("Factura_Clase")))
                Catch ex As Exception

                End Try
                Try
                    ' DBNull becomes 0. A missing column skips the field.
                    .Into("Factura_Servicio_Externo", New TValue(IIf(IsDBNull(rowE("Factura_Servicio_Externo")), 0, rowE("Factura_Servicio_Externo"))))
                Catch ex As Exception

                End Try

                ' The numbering, series and resolution fields are not in a Try, so the header
                ' fails if any of these source columns is absent.
                .Into("Factura_Numero", New TValue(rowE("Factura_Numero")))
                .Into("Serie_id", New TValue(rowE("Serie_id")))
                .Into("Resolucion_id", New TValue(rowE("Resolucion_id")))
                .Into("Resolucion_Fecha", New TValue(rowE("Resolucion_Fecha")))
                .Into("Resolucion_Doc_Inicio", New TValue(rowE("Resolucion_Doc_Inicio")))
                .Into("Resolucion_Doc_Final", New TValue(rowE("Resolucion_Doc_Final")))
                .Into("Resolucion_Tipo_Comprobante_FE", New TValue(rowE("Resolucion_Tipo_Comprobante_FE")))
                .Into("Identificacion_Id", New TValue(rowE("Identificacion_Id")))
                .Into("Identificacion_Nombre", New TValue(rowE("Identificacion_Nombre")))
                .Into("Identificacion_Direccion", New TValue(rowE("Identificacion_Direccion")))
                .Into("Identificacion_Correo", New TValue(rowE("Identificacion_Correo")))
                ' The state comes from the row's "Estado" column and is not set here.
                .Into("Factura_Estado", New TValue(rowE("Estado")))
                .Into("Factura_Descuento_FP", New TValue(rowE("Descuento_FP")))
                .Into("Factura_Descuento_Tarjeta_FP", New TValue(rowE("Descuento_Tarjeta_FP")))

                .Into("Factura_Numero_CAI", New TValue(rowE("Factura_Numero_CAI")))
                .Into("Resolucion_Fec_Vencimiento", New TValue(rowE("Resolucion_Fec_Vencimiento")))
                Try
                    .Into("Marca_Comercial_Id", New TValue(rowE("Marca_Comercial_Id")))
                Catch ex As Exception

                End Try

                ' DBNull exemption values get defaults: type "00", text fields empty and
                ' percentage 0.
                .Into("Factura_Exonera_Tipo", New TValue(IIf(IsDBNull(rowE("Factura_Exonera_Tipo")), "00", rowE("Factura_Exonera_Tipo"))))
                .Into("Factura_Exonera_NumDoc", New TValue(IIf(IsDBNull(rowE("Factura_Exonera_NumDoc")), "", rowE("Factura_Exonera_NumDoc"))))
                .Into("Factura_Exonera_Nombre", New TValue(IIf(IsDBNull(rowE("Factura_Exonera_Nombre")), "", rowE("Factura_Exonera_Nombre"))))
                ' A null exemption date falls back to the server's GetDate() rather than to a literal
                ' value.
                .Into("Factura_Exonera_Fecha", IIf(IsDBNull(rowE("Factura_Exonera_Fecha")), New TField("", "GetDate()"), New TValue(rowE("Factura_Exonera_Fecha"))))
                ' With no exemption data, the header therefore holds type "00", percentage 0 and
                ' the server's current date.
                .Into("Factura_Exonera_Porcentaje", New TValue(IIf(IsDBNull(rowE("Factura_Exonera_Porcentaje")), 0, rowE("Factura_Exonera_Porcentaje"))))
                .Into("Factura_Exonera_Registro_Doc", New TValue(IIf(IsDBNull(rowE("Factura_Exonera_Registro_Doc")), "", rowE("Factura_Exonera_Registro_Doc"))))
                Try
                    ' Guid is copied only if the row has the column, and nothing here generates
                    ' one.
                    .Into("Guid", New TValue(rowE("Guid")))
                Catch ex As Exception

                End Try

                Try
                    .Into("SubDoc_Tipo_Consecutivo", New TValue(IIf(IsDBNull(rowE("SubDoc_Tipo_Consecutivo")), String.Empty, rowE("SubDoc_Tipo_Consecutivo"))))
                Catch ex As Exception

                End Try
                Try
                    ' A DBNull contingency number is stored as 0.
                    .Into("Factura_Num_Contingencia", New TValue(IIf(IsDBNull(rowE("Factura_Num_Contingencia")), 0, rowE("Factura_Num_Contingencia"))))
                Catch ex As Exception

                End Try

                Try
                    ' DBNull folio and numeric-key values become empty strings.
                    .Into("Factura_Folio_Electronico", New TValue(IIf(IsDBNull(rowE("Factura_Folio_Electronico")), String.Empty, rowE("Factura_Folio_Electronico"))))
                Catch ex As Exception

                End Try
                Try
                    .Into("Factura_Clave_Numerica", New TValue(IIf(IsDBNull(rowE("Factura_Clave_Numerica")), String.Empty, rowE("Factura_Clave_Numerica"))))
                Catch ex As Exception

                End Try
                Try
                    ' DBNull becomes 0, and a missing column leaves the field out.
                    .Into("Factura_FE_IdOrigen", New TValue(IIf(IsDBNull(rowE("Factura_FE_IdOrigen")), 0, rowE("Factura_FE_IdOrigen"))))
                Catch ex As Exception

                End Try
                Try
                    .Into("Factura_Formato_Extranjero", New TValue(IIf(IsDBNull(rowE("Factura_Formato_Extranjero")), 0, rowE("Factura_Formato_Extranjero"))))
                Catch ex As Exception

                End Try
                Try
                    ' The target Formato_Id_Identificacion is fed from the row column
                    ' Tipo_Identificacion, not from a column of the same name.
                    .Into("Formato_Id_Identificacion", New TValue(IIf(IsDBNull(rowE("Tipo_Identificacion")), String.Empty, rowE("Tipo_Identificacion"))))
                Catch ex As Exception

                End Try
                Try
                    .Into("Factura_Correo", New TValue(IIf(IsDBNull(rowE("Factura_Correo")), String.Empty, rowE("Factura_Correo"))))
                Catch ex As Exception

                End Try
                Try
                    ' Both fields share one Try. If Factura_Numero_Acceso is present but
                    ' Factura_Autorizacion_DTE is missing, only the first is inserted.
                    .Into("Factura_Numero_Acceso", New TValue(rowE("Factura_Numero_Acceso")))
                    .Into("Factura_Autorizacion_DTE", New TValue(rowE("Factura_Autorizacion_DTE")))
                Catch ex As Exception

                End Try
                Try
                    ' All four retention and perception fields share one Try, and they are added
                    ' in order until the first missing column. If Monto_Retencion is absent, only
                    ' Factura_Porc_Retencion is inserted.
                    .Into("Factura_Porc_Retencion", New TValue(rowE("Porc_Retencion")))
                    .Into("Factura_Monto_Retencion", New TValue(rowE("Monto_Retencion")))
                    .Into("Factura_Porc_Percepcion", New TValue(rowE("Porc_Percepcion")))
                    .Into("Factura_Monto_Percepcion", New TValue(rowE("Monto_Percepcion")))
                Catch ex As Exception

                End Try
                Try
                    ' As above, these are added in order until the first missing column, and the
                    ' rest are silently dropped.
                    .Into("Nivel1_Id", New TValue(rowE("Nivel1_Id")))
                    .Into("Nivel2_Id", New TValue(rowE("Nivel2_Id")))
                    .Into("Identificacion_Correo_CC", New TValue(rowE("Identificacion_Correo_CC")))
                    .Into("Actividad_Economica", New TValue(rowE("Actividad_Economica")))
                Catch ex As Exception

                End Try

                ' Execute runs the insert. On failure, the message joins the library's error with
                ' the generated SQL text to help diagnosis.
                If Not .Execute Then
                    _MsgError = "Encabezado " & .MSG_Error & .SQL
                    Return False
                End If
            End With

            ' Datos de la Cola de Acumulados del MonederoTarj_id
            oInsert.Clear()
            ' oInsert is reused after Clear, so none of the header columns or its table name carry
            ' over into this insert.
            With oInsert
                ' A queue row is written for every invoice, whether or not MonederoTarj_id is
                ' filled. The header's Tipo_Id goes into Factura_Tipo.
                .Table = "Ticket_Cola_Acumulados"
                .Into("Emp_Id", New TValue(rowE("Emp_Id")))
                .Into("Suc_Id", New TValue(rowE("Suc_Id")))
                .Into("Caja_Id", New TValue(rowE("Caja_Id")))
                .Into("Factura_Id", New TValue(rowE("Factura_Id")))
                .Into("Factura_Tipo", New TValue(rowE("Tipo_Id")))
                .Into("Cierre_Id", New TValue(rowE("Cierre_Id")))   ' Dev_Factura:: 14/Agosto/2017
                ' Factura_Aplicada always starts as False for a new queue entry.
                .Into("Factura_Aplicada", New TValue(False))
                .Into("Factura_Fecha", New TValue(Me._Cols.Fecha))
                .Into("MonederoTarj_id", New TValue(rowE("MonederoTarj_id")))

                ' By this point the header row has already been inserted on the same connection. A
                ' failure here returns False but leaves any undoing to whoever controls
                ' _Transaccion.
                If Not .Execute Then
                    ' Unlike the header failure, this message has no "Encabezado " prefix and no
                    ' SQL text.
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With


            ' True is returned only when both inserts have executed.
            Return True
        Catch ex As Exception
            ' This catches errors outside the inner Try blocks, such as a missing required row
            ' column or a failed cast, and reports them as a header failure.
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function


End Class
