' Copies the in-memory rows of a pre-sale into the database, one insert per row, using the shared
' transaction connection. The rows are read from the detail, discount, discount-note, serial and
' coupon tables of _Data. Each method numbers its rows with its own counter starting at 1. Each
' returns True on success, or False with _MsgError set to a prefix, the error text and, for failed
' inserts, the SQL. Insertar_Detalle can overwrite _Preventa_Id, and the later methods use that
' field for rows whose Preventa_Id is -1, so it should run before them.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos

Partial Public Class TPreventa
    Inherits TManagerTable

    ''' <summary>
    ''' Inserts every row of the Detalle table into PV_Preventa_Detalle. When compromised stock
    ''' applies and the document is not a proforma, it also queues one Inv_Cola_Comprometido row per
    ''' detail. The first failure stops the loop, and rows already inserted by this call are not
    ''' undone here.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Try
            Dim r As DataRow
            Dim cont As Integer = 0
            Dim i As New TInsert(_Transaccion.Conexion)
            Dim i2 As New TUpdate(_Transaccion.Conexion)
            Dim objComprometido As New Inventario.TColaInventario(_Transaccion.Conexion)

            'Detalle
            For Each r In _Data.Tables("Detalle").Rows

                'Formar el expression
                i.Clear()
                ' Detalle_Id is the row's position in the Detalle table, so three rows become 1, 2
                ' and 3, whatever ids the rows held before.
                cont += 1
                i.Table = "PV_Preventa_Detalle"
                i.Into("Emp_Id", New TValue(r("Emp_Id")))
                i.Into("TipoDoc_id", New TValue(r("TipoDoc_id")))
                i.Into("Suc_Id", New TValue(r("Suc_Id")))
                ' A Preventa_Id of -1 marks a row that takes the header id held in _Preventa_Id.
                If r("Preventa_Id") = -1 Then
                    i.Into("Preventa_Id", New TValue(_Preventa_Id))
                Else
                    i.Into("Preventa_Id", New TValue(r("Preventa_Id")))
                    ' The row's own id replaces _Preventa_Id, so later rows marked -1, the
                    ' comprometido queue and the other Insertar methods all use it. For example, a
                    ' first row with 57 and a second with -1 both store 57.
                    Me._Preventa_Id = CType(r("Preventa_Id"), Integer)
                End If
                i.Into("Detalle_Id", New TValue(cont))
                i.Into("Articulo_Id", New TValue(r("Articulo_Id")))
                i.Into("Bodega_Id", New TValue(r("Bodega_Id")))
                i.Into("Detalle_Fecha", New TValue(r("Fecha")))
                i.Into("Detalle_Cantidad", New TValue(r("Cantidad")))
                i.Into("Detalle_Costo_Unitario", New TValue(r("Costo_Unitario")))
                i.Into("Detalle_Costo_Unitario_Dolar", New TValue(r("Costo_Unitario_Dolar")))
                i.Into("Detalle_Tipo_Cambio", New TValue(r("Tipo_Cambio")))
                i.Into("Detalle_Precio_Unitario", New TValue(r("Precio_Unitario")))
                i.Into("Detalle_Descuento_Monto", New TValue(r("Descuento_Monto")))
                i.Into("Detalle_Descuento_Porc", New TValue(r("Descuento_Porc")))
                i.Into("Detalle_Desc_Financiero_Porc", New TValue(r("Desc_Financiero_Porc")))
                i.Into("Detalle_Desc_Financiero_Monto", New TValue(r("Desc_Financiero_Monto")))
                i.Into("Detalle_Gasto_Monto", New TValue(r("Gasto_Monto")))
                i.Into("Detalle_Impuesto_Monto", New TValue(r("Impuesto_Monto")))
                i.Into("Detalle_Impuesto_Porc", New TValue(r("Impuesto_Porc")))
                i.Into("Detalle_Total", New TValue(r("Total")))
                ' The read of the row column sits inside its own Try. If it throws, such as when
                ' the Detalle table lacks that column, the column is left out of the insert and
                ' processing continues.
                Try
                    i.Into("Detalle_Porc_Precio_Sug", New TValue(r("Porc_Precio_Sug")))
                Catch ex As Exception
                End Try
                Try
                    i.Into("Detalle_Factor_Unidades", New TValue(r("Factor_Unidades")))
                Catch ex As Exception

                End Try
                i.Into("Detalle_Tiene_Serie", New TValue(r("Tiene_Serie")))
                i.Into("Detalle_Precio_Original", New TValue(r("Precio_Original")))
                Try
                    i.Into("Detalle_Interfaz_Autorizacion", New TValue(r("Interfaz_Autorizacion")))
                Catch ex As Exception

                End Try
                'Detalle_Venta_Extraordinaria
                Try
                    i.Into("Detalle_Venta_Extraordinaria", New TValue(r("Venta_Extraordinaria")))
                Catch ex As Exception

                End Try

                ' A failed insert returns at once, and the message includes the generated SQL to
                ' help with diagnosis.
                If Not i.Execute Then
                    _MsgError = "Detalle " & i.MSG_Error & " " & i.SQL
                    Return False
                End If

                'si esta aplicando comprometidos afectar el inventario
                If _AplicaComprometido Then
                    'Si no es proforma
                    If Not _Cols.Es_Proforma Then
                        ' The same TInsert object is reused for the inventory queue. It is cleared
                        ' first so no detail columns carry over into this insert.
                        i.Clear()
                        i.Table = "Inv_Cola_Comprometido"
                        i.Into("Emp_id", New TValue(r("Emp_Id")))
                        i.Into("Suc_id", New TValue(r("Suc_Id")))
                        i.Into("Bodega_id", New TValue(r("Bodega_Id")))
                        i.Into("Articulo_id", New TValue(r("Articulo_id")))
                        ' The queue row is stamped with the current clock time, not the detail's
                        ' Fecha.
                        i.Into("Cola_Fecha", New TValue(Now()))
                        i.Into("Cola_Cantidad", New TValue(r("Cantidad")))
                        i.Into("Documento_tipo", New TValue("PRV"))
                        ' The document id is _Preventa_Id, which may have just been taken from
                        ' this row's own Preventa_Id.
                        i.Into("Documento_id", New TValue(_Preventa_Id))
                        If Not i.Execute Then
                            ' This failure is thrown, not returned, so the outer Catch turns it
                            ' into a "Detalle " message and returns False.
                            Throw New Exception("Comprometido " & i.MSG_Error & " " & i.SQL)
                        End If
                    End If


                End If
            Next

            ' This is also reached when the Detalle table has no rows.
            Return True

        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the optional Descuento rows into PV_Preventa_Detalle_Descuento. If the table is
    ''' absent, nothing is written and the method returns True.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Try
            Dim r As DataRow
            Dim cont As Integer = 0
            Dim i As New TInsert(_Transaccion.Conexion)

            'Detalle
            If _Data.Tables.Contains("Descuento") Then
                For Each r In _Data.Tables("Descuento").Rows

                    'Formar el expression
                    i.Clear()
                    ' The counter restarts for this table. Detalle_Id here counts discount rows,
                    ' so it need not match the Detalle_Id of the article's detail row.
                    cont += 1
                    i.Table = "PV_Preventa_Detalle_Descuento"
                    i.Into("Emp_Id", New TValue(r("Emp_Id")))
                    i.Into("TipoDoc_id", New TValue(r("TipoDoc_id")))
                    i.Into("Suc_Id", New TValue(r("Suc_Id")))
                    ' Unlike Insertar_Detalle, an explicit Preventa_Id here is written as given
                    ' and does not change _Preventa_Id.
                    If r("Preventa_Id") = -1 Then
                        i.Into("Preventa_Id", New TValue(_Preventa_Id))
                    Else
                        i.Into("Preventa_Id", New TValue(r("Preventa_Id")))
                    End If
                    i.Into("Detalle_Id", New TValue(cont))
                    i.Into("Articulo_Id", New TValue(r("Articulo_Id")))
                    i.Into("Descuento_Id", New TValue(r("Descuento_Id")))
                    i.Into("Descuento_Nombre", New TValue(r("Nombre")))
                    i.Into("Descuento_Monto", New TValue(r("Monto")))
                    i.Into("Descuento_Porcentaje", New TValue(r("Porcentaje")))
                    i.Into("Descuento_Origen", New TValue(r("Origen")))

                    ' A failed insert stops the loop with a "Descuentos" prefix, while an
                    ' exception gets the singular "Descuento" prefix.
                    If Not i.Execute Then
                        _MsgError = "Descuentos " & i.MSG_Error & " " & i.SQL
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

    ''' <summary>
    ''' Has the same structure as Insertar_Detalle_Descuento, but reads the optional Descuento_Nota
    ''' table and writes to PV_Preventa_Detalle_Descuento_Nota. A missing table yields True with no
    ''' inserts.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento_Nota() As Boolean
        Try
            Dim r As DataRow
            Dim cont As Integer = 0
            Dim i As New TInsert(_Transaccion.Conexion)

            'Detalle
            If _Data.Tables.Contains("Descuento_Nota") Then
                For Each r In _Data.Tables("Descuento_Nota").Rows

                    'Formar el expression
                    i.Clear()
                    ' Numbering starts again at 1 and counts only the note-discount rows.
                    cont += 1
                    i.Table = "PV_Preventa_Detalle_Descuento_Nota"
                    i.Into("Emp_Id", New TValue(r("Emp_Id")))
                    i.Into("TipoDoc_id", New TValue(r("TipoDoc_id")))
                    i.Into("Suc_Id", New TValue(r("Suc_Id")))
                    ' A -1 takes the current _Preventa_Id, so the result depends on
                    ' Insertar_Detalle having run first if it changed that field.
                    If r("Preventa_Id") = -1 Then
                        i.Into("Preventa_Id", New TValue(_Preventa_Id))
                    Else
                        i.Into("Preventa_Id", New TValue(r("Preventa_Id")))
                    End If
                    i.Into("Detalle_Id", New TValue(cont))
                    i.Into("Articulo_Id", New TValue(r("Articulo_Id")))
                    i.Into("Descuento_Id", New TValue(r("Descuento_Id")))
                    i.Into("Descuento_Nombre", New TValue(r("Nombre")))
                    i.Into("Descuento_Monto", New TValue(r("Monto")))
                    i.Into("Descuento_Porcentaje", New TValue(r("Porcentaje")))
                    i.Into("Descuento_Origen", New TValue(r("Origen")))

                    If Not i.Execute Then
                        _MsgError = "Descuentos " & i.MSG_Error & " " & i.SQL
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

    ''' <summary>
    ''' Inserts each row of the optional Serie table into PV_Preventa_Detalle_Serie, one row per
    ''' serial number.
    ''' </summary>
    Protected Function Insertar_Detalle_Serie() As Boolean
        Dim r As DataRow
        Dim cont As Integer
        Try

            If _Data.Tables.Contains("Serie") Then
                Dim i As New TInsert(_Transaccion.Conexion)

                ' Detalle_ID numbers serial rows in table order. For example, two serials of the
                ' same article get 1 and 2, not the detail line they belong to.
                cont = 0
                'Series
                For Each r In _Data.Tables("Serie").Rows
                    i.Clear()
                    cont += 1
                    i.Table = "PV_Preventa_Detalle_Serie"
                    i.Into("Emp_id", New TValue(r("Emp_Id")))
                    i.Into("TipoDoc_id", New TValue(r("TipoDoc_id")))
                    i.Into("Suc_id", New TValue(r("Suc_Id")))
                    ' The -1 placeholder resolves to _Preventa_Id, as in the other detail methods.
                    If r("Preventa_Id") = -1 Then
                        i.Into("Preventa_Id", New TValue(_Preventa_Id))
                    Else
                        i.Into("Preventa_Id", New TValue(r("Preventa_Id")))
                    End If
                    i.Into("Articulo_id", New TValue(r("Articulo_id")))
                    i.Into("Detalle_ID", New TValue(cont))
                    i.Into("Detalle_Serie", New TValue(r("Serie")))
                    i.Into("Detalle_Fecha", New TValue(r("Fecha")))
                    i.Into("Detalle_DiasGarantia", New TValue(r("DiasGarantia")))
                    i.Into("Detalle_Devuelto", New TValue(r("Devuelto")))
                    ' Return-related columns are copied as they are found in the row. No value is
                    ' computed here.
                    i.Into("Detalle_Fecha_Dev", New TValue(r("Fecha_Dev")))

                    ' Both a failed insert and an exception report with the "Series" prefix.
                    If Not i.Execute Then
                        _MsgError = "Series " & i.MSG_Error & " " & i.SQL
                        Return False
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            _MsgError = "Series " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the optional CuponDescuento rows into PV_Preventa_Detalle_Cupon. The key columns
    ''' come from the header in _Cols, not from each row.
    ''' </summary>
    Protected Function Insertar_Detalle_Cupon() As Boolean
        Try
            If _Data.Tables.Contains("CuponDescuento") Then
                Dim r As DataRow
                Dim cont As Integer = 0
                Dim i As New TInsert(_Transaccion.Conexion)

                'CuponDescuento
                For Each r In _Data.Tables("CuponDescuento").Rows

                    'Formar el expression
                    i.Clear()
                    cont += 1
                    i.Table = "PV_Preventa_Detalle_Cupon"
                    ' Because the company, document type, branch and pre-sale id come from _Cols,
                    ' every coupon row shares the header's key. No -1 check is made here.
                    i.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    i.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                    i.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    ' This uses _Cols.Preventa_Id, not the _Preventa_Id field that
                    ' Insertar_Detalle may have changed.
                    i.Into("Preventa_Id", New TValue(_Cols.Preventa_Id))
                    i.Into("Detalle_Id", New TValue(cont))
                    i.Into("Articulo_Id", New TValue(r("Articulo_Id")))
                    i.Into("Promocion_Cupon_Id", New TValue(r("Promocion_Cupon_Id")))
                    i.Into("Promocion_Nombre", New TValue(r("Promocion_Nombre")))
                    i.Into("Promocion_Cupon_Tipo", New TValue(r("Promocion_Cupon_Tipo")))
                    i.Into("Promocion_Cupon_Descuento", New TValue(r("Promocion_Cupon_Descuento")))
                    i.Into("Promocion_Cupon_Porcentaje", New TValue(r("Promocion_Cupon_Porcentaje")))
                    i.Into("Promocion_Cupon_Monto", New TValue(r("Promocion_Cupon_Monto")))
                    i.Into("Promocion_Cupon_Piezas_Base", New TValue(r("Promocion_Cupon_Piezas_Base")))
                    i.Into("Promocion_Cupon_Piezas_Nocobradas", New TValue(r("Promocion_Cupon_Piezas_Nocobradas")))
                    ' The row's Monto column is stored as Detalle_Cupon_Monto, separate from the
                    ' promotion's own amount column.
                    i.Into("Detalle_Cupon_Monto", New TValue(r("Monto")))

                    If Not i.Execute Then
                        _MsgError = "CuponDescuento " & i.MSG_Error & " " & i.SQL
                        Return False
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            ' The exception prefix "CuponesPromociones" differs from the "CuponDescuento" prefix
            ' used when an insert fails.
            _MsgError = "CuponesPromociones " & ex.Message
            Return False
        End Try
    End Function


End Class
