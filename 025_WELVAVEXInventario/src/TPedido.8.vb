' Writes one order to the database over the shared _Transaccion connection: a header row in
' Pedido_Encabezado and numbered line rows in Pedido_Detalle, both taken from the Encabezado and
' Detalle tables of _Data. The header methods copy the order key into _Cols and call
' Cargar_Moneda. The detail and delete methods then reuse that key and the exchange-rate state, so
' a header insert or update has to run before the detail insert. Lines are updated by removing
' them and inserting them again, not row by row. Failures come back as False; database errors and
' exceptions are also logged through Save_Msg and copied to _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Catalogos


Partial Public Class TPedido
    Inherits TManagerTable

    ''' <summary>
    ''' Inserts the header from the first row of the Encabezado table and gives the order a new
    ''' Pedido_Id from GetNext_Identity. The key is stored in _Cols so InsertarDetalle can put the
    ''' same key on each line. Any rows after the first in Encabezado are ignored.
    ''' </summary>
    Private Function InsertarEncabezado() As Boolean

        Try
            Dim sent As New TInsert(_Transaccion.Conexion)
            ' If Encabezado has no rows, Rows(0) throws, and the catch below turns that into a
            ' False result.
            Dim dr As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = dr("Emp_Id")
            _Cols.Suc_Id = dr("Suc_Id")
            _Cols.Pedido_Id = GetNext_Identity()
            ' This call comes after Emp_Id is set and before the Pedido_Costo_Neto_Dolar value is
            ' built, which reads _Moneda_Tipo_Cambio.Col.Monto. Keep that order when moving these
            ' lines.
            Cargar_Moneda()

            '.....Definiendo la tabla
            sent.Table = "Pedido_Encabezado"

            '.....Columnas y Valores
            sent.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            sent.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            sent.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))

            sent.Into("CEDI_Id", New TValue(dr("CEDI_Id")))
            sent.Into("Cliente_Id", New TValue(dr("Cliente_Id")))
            sent.Into("Bodega_Cedi", New TValue(dr("Bodega_Cedi")))
            sent.Into("Pedido_Tipo", New TValue(dr("Pedido_Tipo")))
            sent.Into("Pedido_PreFactura", New TValue(dr("Pedido_PreFactura")))
            sent.Into("Pedido_Costo_Bruto", New TValue(dr("Pedido_Costo_Bruto")))
            sent.Into("Pedido_Descuento", New TValue(dr("Pedido_Descuento")))
            sent.Into("Pedido_Impuesto", New TValue(dr("Pedido_Impuesto")))
            sent.Into("Pedido_Costo_Neto", New TValue(dr("Pedido_Costo_Neto")))
            sent.Into("Pedido_Estado", New TValue(dr("Pedido_Estado")))
            sent.Into("Pedido_Usuario_Crea", New TValue(dr("Pedido_Usuario_Crea")))
            ' The creation time is taken from the clock when the insert is built, so any
            ' Pedido_Fecha_Crea value in dr is ignored.
            sent.Into("Pedido_Fecha_Crea", New TValue(Now))
            sent.Into("Pedido_Fecha_Aplica", New TValue(dr("Pedido_Fecha_Aplica")))
            sent.Into("Pedido_Usuario_Aplica", New TValue(dr("Pedido_Usuario_Aplica")))
            sent.Into("Pedido_Fecha_Anula", New TValue(dr("Pedido_Fecha_Anula")))
            sent.Into("Pedido_Usuario_Anula", New TValue(dr("Pedido_Usuario_Anula")))
            sent.Into("Pedido_Fecha_Prepara", New TValue(dr("Pedido_Fecha_Prepara")))
            sent.Into("Pedido_Usuario_Prepara", New TValue(dr("Pedido_Usuario_Prepara")))
            sent.Into("Pedido_Lineas", New TValue(dr("Pedido_Lineas")))
            sent.Into("Pedido_Cantidad", New TValue(dr("Pedido_Cantidad")))
            ' The dollar net cost is computed here rather than read from dr. Aplica_Cambio
            ' receives the company, the local and dollar currencies from _ParamEmpresa, the
            ' literal 1, the current rate in Col.Monto and the row's local net cost.
            sent.Into("Pedido_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, dr("Pedido_Costo_Neto"))))

            sent.Into("Pedido_Tipo_Transito", New TValue(dr("Pedido_Tipo_Transito")))
            sent.Into("Pedido_Observacion", New TValue(dr("Pedido_Observacion")))
            sent.Into("Pedido_Sugerido", New TValue(dr("Pedido_Sugerido")))
            sent.Into("Tipo_PVD", New TValue(dr("Tipo_PVD")))
            sent.Into("Pedido_Saldo_CEDI", New TValue(dr("Pedido_Saldo_CEDI")))
            sent.Into("Prov_Id", New TValue(dr("Prov_Id")))
            sent.Into("Agencia_Id", New TValue(dr("Agencia_Id")))

            ' Tipo_Articulo_Id is optional. If Encabezado lacks the column, or holds DBNull in it,
            ' the insert still runs and the column is left out of the statement. Checking Contains
            ' first avoids the ArgumentException that dr("Tipo_Articulo_Id") throws for a missing
            ' column.
            If _Data.Tables("Encabezado").Rows(0).Table.Columns.Contains("Tipo_Articulo_Id") AndAlso Not IsDBNull(dr("Tipo_Articulo_Id")) Then
                sent.Into("Tipo_Articulo_Id", New TValue(dr("Tipo_Articulo_Id")))
            End If

            If sent.Execute() Then
                Return True
            Else
                ' Execute reports failure by returning False with the text in MSG_Error instead of
                ' throwing. The message is logged under this method's name and copied to _MsgError
                ' for the caller.
                Save_Msg(Me, sent.MSG_Error, "InsertarEncabezado")
                _MsgError = sent.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions, such as a missing Encabezado table or column, are logged with ex.Source
            ' rather than the method name.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts every row of the Detalle table under the key already held in _Cols, so
    ''' InsertarEncabezado or ModificarEncabezado must run first. Those methods also call
    ''' Cargar_Moneda, whose rate feeds each line's dollar cost and Detalle_Tipo_Cambio.
    ''' </summary>
    Private Function InsertarDetalle() As Boolean

        Try
            If Not IsNothing(_Data) Then
                ' A null _Data and an empty Detalle table both set "No hay detalle" without
                ' logging. If the DataSet has no Detalle table, Tables returns Nothing, and the
                ' resulting exception ends in the catch.
                If _Data.Tables("Detalle").Rows.Count > 0 Then
                    '.....Insertar o llenar el detalle
                    Dim dr As DataRow = Nothing
                    ' One TInsert is reused for all rows. Table is set again on each pass, and
                    ' Clear empties the column list after each successful insert so the next row
                    ' starts fresh.
                    Dim sent As New TInsert(_Transaccion.Conexion)
                    ' Detalle_Id is not taken from the row; it is numbered in DataTable order, so
                    ' three rows get 1, 2 and 3. cont only advances after a successful Execute.
                    Dim cont As Integer = 1

                    For Each dr In _Data.Tables("Detalle").Rows

                        '.....Definiendo la tabla
                        sent.Table = "Pedido_Detalle"

                        '.....Columnas y Valores
                        sent.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                        sent.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                        sent.Into("Pedido_Id", New TValue(_Cols.Pedido_Id))
                        sent.Into("Detalle_Id", New TValue(cont))
                        sent.Into("Articulo_Id", New TValue(dr("Articulo_Id")))
                        sent.Into("SubPedido_Id", New TValue(dr("SubPedido_Id")))
                        sent.Into("Detalle_Transito", New TValue(dr("Detalle_Transito")))
                        sent.Into("Detalle_Estado", New TValue(dr("Detalle_Estado")))
                        sent.Into("Detalle_Fecha", New TValue(dr("Detalle_Fecha")))
                        ' Detalle_Sugerido is filled from the row's Sugerido_Original column, and
                        ' Detalle_Sugerido_Diferencia below from Sugerido_Diferencia. The Detalle
                        ' DataTable must carry those source names.
                        sent.Into("Detalle_Sugerido", New TValue(dr("Sugerido_Original")))
                        sent.Into("Detalle_Cantidad", New TValue(dr("Detalle_Cantidad")))
                        sent.Into("Detalle_Despachado", New TValue(dr("Detalle_Despachado")))
                        sent.Into("Detalle_Despachado_Consig", New TValue(dr("Detalle_Despachado_Consig")))
                        sent.Into("Detalle_Despachado_Firme", New TValue(dr("Detalle_Despachado_Firme")))
                        sent.Into("Detalle_Precio_Unitario", New TValue(dr("Detalle_Precio_Unitario")))
                        sent.Into("Detalle_Costo_Bruto", New TValue(dr("Detalle_Costo_Bruto")))
                        sent.Into("Detalle_Descuento", New TValue(dr("Detalle_Descuento")))
                        sent.Into("Detalle_Impuesto", New TValue(dr("Detalle_Impuesto")))
                        sent.Into("Detalle_Costo_Neto", New TValue(dr("Detalle_Costo_Neto")))
                        sent.Into("Detalle_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                              _Moneda_Tipo_Cambio.Col.Monto, dr("Detalle_Costo_Neto"))))
                        ' Stores the same rate that was passed to Aplica_Cambio above, so each
                        ' line records the rate its dollar cost was computed with.
                        sent.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                        sent.Into("Detalle_Sugerido_Diferencia", New TValue(dr("Sugerido_Diferencia")))
                        sent.Into("Detalle_Existencia", New TValue(dr("Detalle_Existencia")))
                        sent.Into("Detalle_Existencia_Cedi", New TValue(dr("Detalle_Existencia_Cedi")))
                        sent.Into("Detalle_PromedioVentaDiaria", New TValue(dr("Detalle_PromedioVentaDiaria")))
                        sent.Into("Detalle_Rotacion_EnDias", New TValue(dr("Detalle_Rotacion_EnDias")))
                        sent.Into("Detalle_Minimo_Existencia", New TValue(dr("Detalle_Minimo_Existencia")))
                        sent.Into("Detalle_Maximo_Existencia", New TValue(dr("Detalle_Maximo_Existencia")))
                        sent.Into("Detalle_Cantidad_Minima", New TValue(dr("Detalle_Cantidad_Minima")))
                        sent.Into("Detalle_Cant_Transito", New TValue(dr("Detalle_Cant_Transito")))
                        sent.Into("Detalle_Factor_Unitario", New TValue(dr("Detalle_Factor_Unitario")))
                        sent.Into("Detalle_Comprometido", New TValue(dr("Detalle_Comprometido")))

                        If sent.Execute() Then
                            sent.Clear()
                            cont += 1
                        Else
                            ' The method returns at the first failing row. Rows already inserted
                            ' by earlier passes of this loop are not undone here.
                            Save_Msg(Me, sent.MSG_Error, "InsertarDetalle")
                            _MsgError = sent.MSG_Error
                            Return False
                        End If
                    Next

                    Return True
                Else
                    _MsgError = "No hay detalle"
                    Return False
                End If
            Else
                _MsgError = "No hay detalle"
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Updates the stored header that matches Emp_Id, Suc_Id and Pedido_Id from the first
    ''' Encabezado row. Unlike the insert, the existing Pedido_Id is read from dr, and CEDI_Id is
    ''' also kept in _Cols.
    ''' </summary>
    Private Function ModificarEncabezado() As Boolean

        Try
            Dim dr As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = dr("Emp_Id")
            _Cols.Suc_Id = dr("Suc_Id")
            _Cols.CEDI_Id = dr("CEDI_Id")
            _Cols.Pedido_Id = dr("Pedido_Id")
            Cargar_Moneda()

            Dim sent As New TUpdate(_Transaccion.Conexion)

            'Definiendo tabla para actualizar
            sent.Table = "Pedido_Encabezado"

            'Columnas y Valores
            sent.SetValue("CEDI_Id", New TValue(_Cols.CEDI_Id))
            sent.SetValue("Cliente_Id", New TValue(dr("Cliente_Id")))
            sent.SetValue("Bodega_Cedi", New TValue(dr("Bodega_Cedi")))
            sent.SetValue("Pedido_Costo_Bruto", New TValue(dr("Pedido_Costo_Bruto")))
            sent.SetValue("Pedido_Descuento", New TValue(dr("Pedido_Descuento")))
            sent.SetValue("Pedido_Impuesto", New TValue(dr("Pedido_Impuesto")))
            sent.SetValue("Pedido_Costo_Neto", New TValue(dr("Pedido_Costo_Neto")))

            ' When the incoming state is "AP", the column is left out of the SET list and the
            ' stored state stays as it was. Any other value overwrites it.
            If dr("Pedido_Estado") <> "AP" Then
                sent.SetValue("Pedido_Estado", New TValue(dr("Pedido_Estado")))
            End If
            ' A creator value of 0 or less leaves the stored creator unchanged.
            If dr("Pedido_Usuario_Crea") > 0 Then
                ' Validar que no se sobreescriba el usuario que hace la consulta para hacerlo pasar por el usuario que hizo la copia
                sent.SetValue("Pedido_Usuario_Crea", New TValue(dr("Pedido_Usuario_Crea")))
            End If
            ' Pedido_Tipo, Pedido_PreFactura, Pedido_Fecha_Crea, Pedido_Fecha_Aplica, Prov_Id and
            ' Agencia_Id are written only on insert. This update leaves them as stored.
            sent.SetValue("Pedido_Usuario_Aplica", New TValue(dr("Pedido_Usuario_Aplica")))
            sent.SetValue("Pedido_Fecha_Anula", New TValue(dr("Pedido_Fecha_Anula")))
            sent.SetValue("Pedido_Usuario_Anula", New TValue(dr("Pedido_Usuario_Anula")))
            sent.SetValue("Pedido_Fecha_Prepara", New TValue(dr("Pedido_Fecha_Prepara")))
            sent.SetValue("Pedido_Usuario_Prepara", New TValue(dr("Pedido_Usuario_Prepara")))
            sent.SetValue("Pedido_Lineas", New TValue(dr("Pedido_Lineas")))
            sent.SetValue("Pedido_Cantidad", New TValue(dr("Pedido_Cantidad")))
            sent.SetValue("Pedido_Costo_Neto_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1, _Moneda_Tipo_Cambio.Col.Monto, dr("Pedido_Costo_Neto"))))
            sent.SetValue("Pedido_Tipo_Transito", New TValue(dr("Pedido_Tipo_Transito")))
            sent.SetValue("Pedido_Observacion", New TValue(dr("Pedido_Observacion")))
            sent.SetValue("Pedido_Sugerido", New TValue(dr("Pedido_Sugerido")))
            sent.SetValue("Tipo_PVD", New TValue(dr("Tipo_PVD")))
            sent.SetValue("Pedido_Saldo_CEDI", New TValue(dr("Pedido_Saldo_CEDI")))

            If _Data.Tables("Encabezado").Rows(0).Table.Columns.Contains("Tipo_Articulo_Id") AndAlso Not IsDBNull(dr("Tipo_Articulo_Id")) Then
                sent.SetValue("Tipo_Articulo_Id", New TValue(dr("Tipo_Articulo_Id")))
            End If

            'Filtros
            sent.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sent.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sent.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

            If sent.Execute() Then
                Return True
            Else
                Save_Msg(Me, sent.MSG_Error, "ModificarEncabezado")
                _MsgError = sent.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Replaces the lines instead of editing them. RemoverDetalle runs first, and InsertarDetalle
    ''' is called only if it returns True, so every line is renumbered from 1. A False from
    ''' RemoverDetalle is passed back without setting _MsgError here.
    ''' </summary>
    Private Function ModificarDetalle() As Boolean

        Try
            If RemoverDetalle() Then
                Return InsertarDetalle()
            Else
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Deletes the header by the key in _Cols without reading _Data. The key must already have been
    ''' set by an earlier call such as InsertarEncabezado or ModificarEncabezado.
    ''' </summary>
    Private Function RemoverEncabezado() As Boolean

        Try
            Dim sent As New TDelete(_Transaccion.Conexion)

            'Definiendo la tabla
            sent.Table = "Pedido_Encabezado"

            'Filtros
            sent.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            sent.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            sent.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))

            If sent.Execute Then
                Return True
            Else
                Save_Msg(Me, sent.MSG_Error, "RemoverEncabezado")
                _MsgError = sent.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
