' Writes an invoice's detail lines and discount lines to the database through the connection of
' the transaction in _Transaccion, reading rows from the _Data DataSet and header values from
' _Cols. Insertar_Detalle inserts one Ticket_Detalle row per line of the "Detalle" table and
' queues a negative inventory movement for it. Depending on the _AplicaComprometidoExpress and
' _AplicaComprometidoCEDI flags and the invoice origin, it also writes Inv_Cola_Comprometido rows,
' either per line or after the loop from Exp_Suborden_Detalle_Par. Insertar_Detalle_Descuento
' copies the optional "Descuento" table into Ticket_Detalle_Descuento. Both stop at the first
' failure, store a message in _MsgError and return False instead of letting an exception escape.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario

Partial Public Class TFactura
    Inherits TManagerTable

    'Constantes 

    Protected Function Insertar_Detalle() As Boolean
        ' Exceptions thrown inside, including the ones raised on a failed inventory queue or
        ' committed insert, end in the final Catch, which prefixes "Detalle" to the message and
        ' returns False.
        Try
            Dim dr As DataRow
            ' Ln numbers lines in the order the rows appear in the Detalle table and becomes
            ' Detalle_Id, so three rows get ids 1, 2 and 3 whatever the row contents.
            Dim Ln As Integer = 0
            ' One TInsert object is reused for every detail row and for the committed inserts, so
            ' each use must begin with Clear.
            Dim Insert As New TInsert(_Transaccion.Conexion)
            Dim upd As New AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim Cola As New TColaInventario(_Transaccion.Conexion)

            For Each dr In _Data.Tables("Detalle").Rows
                ' Without Clear, columns from the previous line or from the committed insert at
                ' the end of the previous iteration would still be part of this insert.
                Insert.Clear()
                Ln += 1
                Insert.Table = "Ticket_Detalle"
                Insert.Into("Emp_Id", New TValue(dr("Emp_Id")))
                Insert.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                Insert.Into("Suc_Id", New TValue(dr("Suc_Id")))
                Insert.Into("Caja_Id", New TValue(dr("Caja_Id")))
                Insert.Into("Factura_Id", New TValue(dr("Factura_Id")))
                Insert.Into("Detalle_Id", New TValue(Ln))
                Insert.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                Insert.Into("Bodega_Id", New TValue(dr("Bodega_Id")))
                ' The date comes from the header values in _Cols, not from the row, so every line
                ' of the invoice gets the same date.
                Insert.Into("Detalle_Fecha", New TValue(_Cols.Fecha))
                Insert.Into("Detalle_Cantidad", New TValue(dr("Cantidad")))
                Insert.Into("Detalle_Articulo_Nombre", New TValue(dr("Articulo_Nombre")))
                ' During synchronization the stored balance is forced to 0 instead of the row's
                ' Saldo.
                If Me.Sincronizacion = True Then
                    Insert.Into("Detalle_Saldo", New TValue(0))
                Else
                    Insert.Into("Detalle_Saldo", New TValue(dr("Saldo")))
                End If

                Insert.Into("Detalle_Costo_Unitario", New TValue(dr("Costo_Unitario")))

                Insert.Into("Detalle_Precio_Unitario", New TValue(dr("Precio_Unitario")))
                Insert.Into("Detalle_Descuento_Monto", New TValue(dr("Descuento_Monto")))
                Insert.Into("Detalle_Descuento_Porc", New TValue(dr("Descuento_Porc")))
                Insert.Into("Detalle_Impuesto_Monto", New TValue(dr("Impuesto_Monto")))
                Insert.Into("Detalle_Impuesto_Porc", New TValue(dr("Impuesto_Porc")))
                Insert.Into("Detalle_Gasto_Monto", New TValue(dr("Gasto_Monto")))
                Insert.Into("Detalle_Puntaje", New TValue(dr("Puntaje")))
                Insert.Into("Detalle_Total", New TValue(dr("Total")))
                Insert.Into("Detalle_Regalo", New TValue(dr("Regalo")))
                Insert.Into("Detalle_Costo_Unitario_Dolar", New TValue(dr("Costo_Unitario_Dolar")))
                Insert.Into("Detalle_Tipo_Cambio", New TValue(dr("Tipo_Cambio")))
                ' These columns may be absent from the DataTable; reading a missing column throws,
                ' and the empty Catch just leaves that field out of the insert.
                Try
                    Insert.Into("Detalle_Porc_Precio_Sug", New TValue(dr("Porc_Precio_Sug")))
                Catch ex As Exception

                End Try
                Try
                    Insert.Into("Detalle_Factor_Unidades", New TValue(dr("Factor_Unidades")))
                Catch ex As Exception

                End Try
                Insert.Into("Detalle_Tiene_Serie", New TValue(dr("Tiene_Serie")))
                ' Detalle_Manejo_Costo falls back to "CActu" both when the value is null and when
                ' the column does not exist.
                Try
                    If Not IsDBNull(dr("Manejo_Costo")) Then
                        Insert.Into("Detalle_Manejo_Costo", New TValue(dr("Manejo_Costo")))
                    Else
                        Insert.Into("Detalle_Manejo_Costo", New TValue("CActu"))
                    End If


                Catch ex As Exception
                    Insert.Into("Detalle_Manejo_Costo", New TValue("CActu"))
                End Try

                'MONEDERO
                If _Cols.MonederoTarj_id <> "" Then
                    Insert.Into("Detalle_AcumMonedero", New TValue(dr("AcumMonedero")))
                    Insert.Into("Detalle_PorcMonedero", New TValue(dr("PorcMonedero")))
                Else
                    Insert.Into("Detalle_AcumMonedero", New TValue(0))
                    Insert.Into("Detalle_PorcMonedero", New TValue(0))
                End If
                Insert.Into("Detalle_Unidad_Simbolo", New TValue(dr("Unidad_Simbolo")))
                Insert.Into("Detalle_Peso_Total", New TValue(dr("Peso_Total")))
                Insert.Into("Detalle_Costo_Fact", New TValue(dr("Costo_Fact")))
                Insert.Into("Detalle_Precio_Original", New TValue(dr("Precio_Original")))
                Insert.Into("Detalle_Desc_Financiero_Porc", New TValue(dr("Desc_Financiero_Porc")))
                Insert.Into("Detalle_Desc_Financiero_Monto", New TValue(dr("Desc_Financiero_Monto")))
                Insert.Into("PV_Alerta_Id", New TValue(dr("PV_Alerta_Id")))
                ' Both fields share one Try: if Comision_Adm_Seguro is missing,
                ' Venta_Extraordinaria is skipped too, while if only the second is missing the
                ' first is already added.
                Try
                    Insert.Into("Detalle_Comision_Adm_Seguro", New TValue(dr("Comision_Adm_Seguro")))
                    Insert.Into("Detalle_Venta_Extraordinaria", New TValue(dr("Venta_Extraordinaria")))
                Catch ex As Exception

                End Try

                ' A failed insert returns at once with the generated SQL in the message, so later
                ' lines and their inventory movements are not written.
                If Not Insert.Execute Then
                    _MsgError = "Detalle " & Insert.MSG_Error & " " & Insert.SQL
                    Return False
                End If

                ' AGREGADO 16 DE OCTUBRE DEL 2012
                ' GENERA COLA DE INVENTARIO
                Cola.Col.Initialize()
                ' Initialize comes first because the same queue record is reused for every line.
                Cola.Col.Emp_id = dr("Emp_Id") : Cola.Col.Suc_id = dr("Suc_Id") : Cola.Col.Bodega_id = dr("Bodega_Id")
                Cola.Col.Caja_id = dr("Caja_Id") : Cola.Col.Articulo_id = dr("Articulo_Id")
                Cola.Col.Operacion = TTipo_Operacion.Egreso
                ' Sales leave stock, so the quantity is negated: 5 units sold queue -5 as an
                ' egress.
                Cola.Col.Cantidad = dr("Cantidad") * -1

                Cola.Col.Documento_Tipo = TipoFactura
                Cola.Col.Documento_id = dr("Factura_Id")
                ' Customer and user always come from the first row of the Encabezado table, shared
                ' by all lines.
                Cola.Col.Cliente_Id = _Data.Tables("Encabezado").Rows(0).Item("Cliente_Id")
                ' Descuento_Monto is subtracted straight from the unit price, so a price of 100
                ' with a discount of 15 queues 85.
                Cola.Col.Precio_con_Descuento = dr("Precio_Unitario") - dr("Descuento_Monto")
                Cola.Col.Usuario_Id_Aplica = _Data.Tables("Encabezado").Rows(0).Item("Usuario_Id")
                ' Unlike a failed detail insert, a queue failure throws; the outer Catch still
                ' turns it into False with a "Detalle" message.
                If Not Cola.Insert() Then
                    Throw New Exception("Insert Cola Existencias " & Cola.MSG_Error)
                End If
                ' FIN

                'Colocarle comprometido de acuerdo con la Explosion.
                If _AplicaComprometidoExpress Then
                    ' Only "EX" origin invoices get a per-line committed row here, tagged "EXF"
                    ' with the negated line quantity.
                    If _Cols.Factura_Origen = "EX" Then
                        Insert.Clear()
                        Insert.Table = "Inv_Cola_Comprometido"
                        Insert.Into("Emp_id", New TValue(dr("Emp_Id")))
                        Insert.Into("Suc_id", New TValue(dr("Suc_Id")))
                        Insert.Into("Bodega_id", New TValue(dr("Bodega_Id")))
                        Insert.Into("Articulo_id", New TValue(dr("Articulo_id")))
                        Insert.Into("Cola_Fecha", New TValue(Now))
                        Insert.Into("Cola_Cantidad", New TValue(dr("Cantidad") * -1))
                        Insert.Into("Documento_Tipo", New TValue("EXF"))
                        Insert.Into("Documento_id", New TValue(dr("Factura_Id")))
                        If Not Insert.Execute Then
                            Throw New Exception("Comprometido " & Insert.MSG_Error & " " & Insert.SQL)
                        End If
                    End If
                End If

                ' The CEDI committed row does not depend on the invoice origin and uses
                ' TipoFactura as the document type instead of "EXF".
                If _AplicaComprometidoCEDI Then
                    Insert.Clear()
                    Insert.Table = "Inv_Cola_Comprometido"
                    Insert.Into("Emp_id", New TValue(dr("Emp_Id")))
                    Insert.Into("Suc_id", New TValue(dr("Suc_Id")))
                    Insert.Into("bodega_id", New TValue(dr("Bodega_Id")))
                    Insert.Into("Articulo_id", New TValue(dr("Articulo_id")))
                    Insert.Into("Cola_Fecha", New TValue(Now))
                    Insert.Into("Cola_Cantidad", New TValue(dr("Cantidad") * -1))
                    Insert.Into("Documento_tipo", New TValue(TipoFactura))
                    Insert.Into("Documento_id", New TValue(dr("Factura_Id")))
                    If Not Insert.Execute Then
                        Throw New Exception("Comprometido " & Insert.MSG_Error & " " & Insert.SQL)
                    End If
                End If
                'limpiando el comprometido en el caso de la ExpressOrd

            Next


            ' After all lines, "PU" origin invoices copy committed quantities from
            ' Exp_Suborden_Detalle_Par, one insert-from-select per FacturaExpress row; a missing
            ' table means nothing is written.
            If _AplicaComprometidoExpress Then
                If _Cols.Factura_Origen = "PU" Then
                    If _Data.Tables.Contains("FacturaExpress") Then
                        For Each dr In _Data.Tables("FacturaExpress").Rows
                            Insert.Clear()
                            Insert.Table = "Inv_Cola_Comprometido"
                            Insert.Into("Emp_id", New TField("distinct Emp_Id"))
                            Insert.Into("Suc_id", New TValue(dr("Suc_Id")))
                            ' The warehouse is taken from the queue record, so it is the Bodega_Id
                            ' of the last detail line processed in the loop above.
                            Insert.Into("Bodega_id", New TValue(Cola.Col.Bodega_id))
                            Insert.Into("Articulo_id", New TField("Articulo_id"))
                            Insert.Into("Cola_Fecha", New TValue(Now))
                            ' The quantity is computed per source row in the query as
                            ' Detalle_Pedido times -1.
                            Insert.Into("Cola_Cantidad", New TExpOperation(New TField("Detalle_Pedido"), OperacionExp.Mult, New TValue(-1)))
                            Insert.Into("Documento_Tipo", New TValue("EXF"))
                            Insert.Into("Documento_id", New TValue(dr("Factura_Id")))
                            ' Source rows are matched on the Emp_Id, Orden_Id and CC_Id of the
                            ' current FacturaExpress row.
                            Insert.From(New TFrom("Exp_Suborden_Detalle_Par", True))
                            Insert.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dr("Emp_Id")))
                            Insert.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(dr("Orden_Id")))
                            Insert.Where(New TField("CC_Id"), OperadoresFiltros.Igual, New TValue(dr("CC_Id")))

                            If Not Insert.Execute Then
                                Throw New Exception("Comprometido " & Insert.MSG_Error & " " & Insert.SQL)
                            End If
                        Next
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A DataSet without a Descuento table is not an error: nothing is inserted and the function
    ''' returns True.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Try
            Dim dr As DataRow
            ' The counter runs over the whole Descuento table regardless of Articulo_Id: two
            ' discounts on one article and one on another get 1, 2 and 3.
            Dim ln As Integer = 0
            Dim insert As New TInsert(_Transaccion.Conexion)
            If _Data.Tables.Contains("Descuento") Then
                For Each dr In _Data.Tables("Descuento").Rows
                    insert.Clear()
                    ln += 1
                    insert.Table = "Ticket_Detalle_Descuento"
                    insert.Into("Emp_Id", New TValue(dr("Emp_Id")))
                    insert.Into("TipoDoc_id", New TValue(dr("TipoDoc_id")))
                    insert.Into("Suc_Id", New TValue(dr("Suc_Id")))
                    insert.Into("Caja_Id", New TValue(dr("Caja_Id")))
                    insert.Into("Factura_Id", New TValue(dr("Factura_Id")))
                    insert.Into("Detalle_Id", New TValue(ln))
                    insert.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                    insert.Into("Descuento_Id", New TValue(dr("Descuento_Id")))
                    ' A null name is stored as an empty string and, below, a null Origen as 0, so
                    ' neither column receives DBNull from these fields.
                    insert.Into("Descuento_Nombre", New TValue(IIf(IsDBNull(dr("Nombre")), "", dr("Nombre"))))
                    insert.Into("Descuento_Monto", New TValue(dr("Monto")))
                    insert.Into("Descuento_Porcentaje", New TValue(dr("Porcentaje")))
                    insert.Into("Descuento_Origen", New TValue(IIf(IsDBNull(dr("Origen")), 0, dr("Origen"))))
                    ' On failure the message names the SQL and the function returns False, leaving
                    ' later discount rows unwritten.
                    If Not insert.Execute Then
                        _MsgError = "Descuentos " & insert.MSG_Error & " " & insert.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Descuento " & ex.Message
            Return False
        End Try
    End Function


End Class
