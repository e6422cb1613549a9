' Applies a batch price or margin change to item-by-branch rows and records it in two logs. For
' each input row, the shared _Cols record is filled and new prices or margins are worked out
' according to _Formula. The per-change log row is then written from the stored values,
' ModifyPrecios saves _Cols, and a detail line is added to one batch log record. That batch record
' is inserted once, after the loop. All data objects use the connection of _Transaccion, and the
' per-change log must run before ModifyPrecios so that its previous-value columns read the row
' before it is overwritten.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Partial Public Class TArticuloXSucursal
    Inherits TManagerTable



    ''' <summary>
    ''' Returns True or throws; any failing step, including the final batch log insert, ends in an
    ''' exception. pArticulo must supply the columns Emp, Suc, Art, Costo, Imp, Des, Precio1 to
    ''' Precio6 and Margen1 to Margen6. pEsHijo takes the row's own prices or margins instead of the
    ''' _Valor fields. pForma_Precio_Ult_Costo subtracts the Des amount from cost for formula 1, and
    ''' pRedondeos is passed to Rutinas.Redondear.
    ''' </summary>
    Private Function Actualizar_MargenPrecio(ByVal pXml As String, _
                                             ByVal pUsuario As Integer, _
                                             ByVal pArticulo As DataTable, _
                                             ByVal pForma_Precio_Ult_Costo As Boolean, _
                                             ByVal pRedondeos As DataTable, _
                                             Optional ByVal pEsHijo As Boolean = False) As Boolean

        ' Is never set to False here, because failures leave through the Catch instead.
        Dim IsCorrect As Boolean = True

        Try
            Dim fReg As DataRow
            Dim Update As New TUpdate(_Transaccion.Conexion)
            Dim TBitacora As New TBitacoraPrecios(_Transaccion.Conexion)
            Dim RBitacora As New TRegBitacoraPrecios
            ' The batch header is built once, before the loop, and carries the request XML and the
            ' user. Bitacora_Id starts at 0, and the detail table comes from
            ' Generar_Estructura_Detalle and is filled with one line per row below.
            With RBitacora
                .Emp_Id = _Empresa
                .Bitacora_Id = 0
                .Fecha = Now
                .XML = pXml
                .Usuario_Id = pUsuario
                .Estado = "AP"
                .Fecha_Reversion = Now
                .Usuario_Reversion = 0

                .Detalle = TBitacora.Generar_Estructura_Detalle()
            End With
            For Each fReg In pArticulo.Rows
                ' _Cols is a single shared record reused for every row, so each field set here
                ' overwrites the previous row's value, and fields not assigned on a branch keep
                ' what the last row left.
                _Cols.Emp_Id = fReg("Emp")
                _Cols.Suc_Id = fReg("Suc")
                _Cols.Articulo_Id = fReg("Art")
                _Cols.Costo_Actual = fReg("Costo")
                ' The formula code is stored as the row's Precio_Fijo value and also picks the
                ' branch in the Select Case below.
                _Cols.Precio_Fijo = _Formula
                _Cols.Activo = True
                _Cols.Activo_Venta = True

                ' When pEsHijo is set, figures come straight from the input row, with no tax
                ' removal and no _Valor fields.
                If pEsHijo Then
                    If _Formula = 0 Then
                        _Cols.Precio1 = fReg("Precio1")
                        _Cols.Precio2 = fReg("Precio2")
                        _Cols.Precio3 = fReg("Precio3")
                        _Cols.Precio4 = fReg("Precio4")
                        _Cols.Precio5 = fReg("Precio5")
                        _Cols.Precio6 = fReg("Precio6")
                    Else
                        _Cols.Margen1 = fReg("Margen1")
                        _Cols.Margen2 = fReg("Margen2")
                        _Cols.Margen3 = fReg("Margen3")
                        _Cols.Margen4 = fReg("Margen4")
                        _Cols.Margen5 = fReg("Margen5")
                        _Cols.Margen6 = fReg("Margen6")
                    End If
                Else
                    ' With formula 0 the _Valor fields are prices; otherwise they are margin
                    ' percentages. In both cases a field of 0 or less keeps the row's stored
                    ' value.
                    If _Formula = 0 Then
                        ' A positive _ValorN is a price that includes tax, so tax is taken off.
                        ' For example, _Valor1 116 with Imp 16 gives 116 / 1.16 = 100. IIf
                        ' evaluates both branches, so Imp and the stored price are read even when
                        ' only one of them is used.
                        _Cols.Precio1 = IIf(_Valor1 > 0, _Valor1 / (1 + (fReg("Imp") / 100)), fReg("Precio1"))
                        _Cols.Precio2 = IIf(_Valor2 > 0, _Valor2 / (1 + (fReg("Imp") / 100)), fReg("Precio2"))
                        _Cols.Precio3 = IIf(_Valor3 > 0, _Valor3 / (1 + (fReg("Imp") / 100)), fReg("Precio3"))
                        _Cols.Precio4 = IIf(_Valor4 > 0, _Valor4 / (1 + (fReg("Imp") / 100)), fReg("Precio4"))
                        _Cols.Precio5 = IIf(_Valor5 > 0, _Valor5 / (1 + (fReg("Imp") / 100)), fReg("Precio5"))
                        _Cols.Precio6 = IIf(_Valor6 > 0, _Valor6 / (1 + (fReg("Imp") / 100)), fReg("Precio6"))
                    Else
                        '// Nota: Los margenes no se toma en cuenta el impuesto
                        _Cols.Margen1 = IIf(_Valor1 > 0, _Valor1, fReg("Margen1"))
                        _Cols.Margen2 = IIf(_Valor2 > 0, _Valor2, fReg("Margen2"))
                        _Cols.Margen3 = IIf(_Valor3 > 0, _Valor3, fReg("Margen3"))
                        _Cols.Margen4 = IIf(_Valor4 > 0, _Valor4, fReg("Margen4"))
                        _Cols.Margen5 = IIf(_Valor5 > 0, _Valor5, fReg("Margen5"))
                        _Cols.Margen6 = IIf(_Valor6 > 0, _Valor6, fReg("Margen6"))
                    End If
                End If


                ' Formula 0 keeps the prices and derives margins, while 1 and 2 keep the margins
                ' and derive prices from cost. Any other value sets no price in this block.
                Select Case _Formula
                    Case 0 ' Forzar Precios
                        If _Cols.Costo_Actual > 0 Then
                            ' The margin is worked out from the net price over current cost.
                            ' Example: price 125 and cost 100 give (1.25 - 1) * 100 = 25. When
                            ' cost is zero or less, the row's stored margins are kept.
                            _Cols.Margen1 = ((_Cols.Precio1 / _Cols.Costo_Actual) - 1) * 100
                            _Cols.Margen2 = ((_Cols.Precio2 / _Cols.Costo_Actual) - 1) * 100
                            _Cols.Margen3 = ((_Cols.Precio3 / _Cols.Costo_Actual) - 1) * 100
                            _Cols.Margen4 = ((_Cols.Precio4 / _Cols.Costo_Actual) - 1) * 100
                            _Cols.Margen5 = ((_Cols.Precio5 / _Cols.Costo_Actual) - 1) * 100
                            _Cols.Margen6 = ((_Cols.Precio6 / _Cols.Costo_Actual) - 1) * 100
                        Else
                            _Cols.Margen1 = fReg("Margen1")
                            _Cols.Margen2 = fReg("Margen2")
                            _Cols.Margen3 = fReg("Margen3")
                            _Cols.Margen4 = fReg("Margen4")
                            _Cols.Margen5 = fReg("Margen5")
                            _Cols.Margen6 = fReg("Margen6")
                        End If
                    Case 1 ' FIFO
                        If _Cols.Costo_Actual > 0 Then

                            Dim xCosto_Precio_Real As Double
                            ' Subtracts the row's Des amount from current cost before pricing.
                            If pForma_Precio_Ult_Costo Then
                                xCosto_Precio_Real = _Cols.Costo_Actual - fReg("Des")
                            Else
                                xCosto_Precio_Real = _Cols.Costo_Actual
                            End If


                            ' The price is the cost base plus the margin percent, rounded to 2
                            ' decimals and then passed through Rutinas.Redondear with the
                            ' pRedondeos table. For example, cost 100 and Des 20 give a base of
                            ' 80, and a margin of 25 gives 80 + 80 * 25 / 100 = 100.00 before
                            ' Redondear.
                            _Cols.Precio1 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen1) / 100, 2), pRedondeos)
                            _Cols.Precio2 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen2) / 100, 2), pRedondeos)
                            _Cols.Precio3 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen3) / 100, 2), pRedondeos)
                            _Cols.Precio4 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen4) / 100, 2), pRedondeos)
                            _Cols.Precio5 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen5) / 100, 2), pRedondeos)
                            _Cols.Precio6 = Rutinas.Redondear(Math.Round(xCosto_Precio_Real + (xCosto_Precio_Real * _Cols.Margen6) / 100, 2), pRedondeos)
                        Else
                            ' With a cost of zero or less no price is computed, and the row's
                            ' stored prices are kept.
                            _Cols.Precio1 = fReg("Precio1")
                            _Cols.Precio2 = fReg("Precio2")
                            _Cols.Precio3 = fReg("Precio3")
                            _Cols.Precio4 = fReg("Precio4")
                            _Cols.Precio5 = fReg("Precio5")
                            _Cols.Precio6 = fReg("Precio6")
                        End If
                    Case 2 ' LIFO
                        If _Cols.Costo_Actual > 0 Then
                            ' Uses the same price formula as formula 1, but always on the full
                            ' current cost with no Des discount.
                            _Cols.Precio1 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen1) / 100, 2), pRedondeos)
                            _Cols.Precio2 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen2) / 100, 2), pRedondeos)
                            _Cols.Precio3 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen3) / 100, 2), pRedondeos)
                            _Cols.Precio4 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen4) / 100, 2), pRedondeos)
                            _Cols.Precio5 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen5) / 100, 2), pRedondeos)
                            _Cols.Precio6 = Rutinas.Redondear(Math.Round(_Cols.Costo_Actual + (_Cols.Costo_Actual * _Cols.Margen6) / 100, 2), pRedondeos)
                        Else
                            _Cols.Precio1 = fReg("Precio1")
                            _Cols.Precio2 = fReg("Precio2")
                            _Cols.Precio3 = fReg("Precio3")
                            _Cols.Precio4 = fReg("Precio4")
                            _Cols.Precio5 = fReg("Precio5")
                            _Cols.Precio6 = fReg("Precio6")
                        End If
                End Select

                ' Must run before ModifyPrecios, because the log reads the stored
                ' Articulo_x_Sucursal row for its previous-value columns and takes the new values
                ' from _Cols. The document type "MAS" tags entries written through this batch
                ' path.
                If Not Inserta_Bitacora_Cambio_Precios("MAS", pUsuario) Then Throw New Exception(_MsgError)
                ' Writes the values now held in _Cols; a False result becomes an exception
                ' carrying _MsgError.
                If Not ModifyPrecios(Nothing) Then Throw New Exception(_MsgError)

                ' Adds one detail line for this input row to the batch header built above.
                If Not Agregar_Detalle_Bitacora(fReg, RBitacora) Then Throw New Exception(_MsgError)

            Next

            ' The header, with all its detail lines, is inserted once, after every row has been
            ' applied.
            TBitacora.Col = RBitacora

            If Not TBitacora.Insert Then Throw New Exception(TBitacora.MSG_Error)

        Catch ex As Exception
            ' Throws a new exception holding only the message, so the caller gets neither the
            ' original exception type nor its stack trace.
            Throw New Exception(ex.Message)
        End Try

        Return IsCorrect
    End Function

    ''' <summary>
    ''' Writes one row to Inv_Bitacora_Ent_Cambio_Precio, pairing the stored values for the current
    ''' _Cols key with the new values in _Cols. On any error it logs through Save_Msg, stores the
    ''' message in _MsgError and returns False. pUsuario_Id is -1 when not passed.
    ''' </summary>
    Private Function Inserta_Bitacora_Cambio_Precios(ByVal pDocumentoTipo As String, Optional ByVal pUsuario_Id As Integer = -1) As Boolean
        Dim IsCorrect As Boolean
        Try

            Dim Prm As TRegParamEmpresa = Nothing
            Dim xCosto_X_Empresa As String = ""
            Dim xPrecio_X_Empresa As String = ""

            Dim Parametros As New TParametrosEmpresa(_Transaccion.Conexion)
            ' If the company parameters fail to load, both flag columns are written with their
            ' initial values.
            If Parametros.Load(_Cols.Emp_Id) Then
                Prm = Parametros.Param
                ' Costo_X_Sucursal and Precios_X_Sucursal are stored as the text "SI" or "NO".
                xCosto_X_Empresa = IIf(Prm.Costo_X_Sucursal, "SI", "NO")
                xPrecio_X_Empresa = IIf(Prm.Precios_X_Sucursal, "SI", "NO")
            End If

            Dim QDatos As New TQuery(_Transaccion.Conexion)
            Dim Insert As New TInsert(_Transaccion.Conexion)

            ' Reads the whole current row for the key of _Cols, which gives the values as they
            ' were before this change.
            With QDatos
                .Clear()
                .Selected(New TAsterisco)
                .From(New TFrom("Articulo_x_Sucursal", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Articulo_Id))

            End With

            If Not QDatos.Open Then Throw New Exception(QDatos.MSG_Error)

            Insert.Clear()
            With Insert
                .Table = "Inv_Bitacora_Ent_Cambio_Precio"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("Articulo_Id", New TValue(_Cols.Articulo_Id))
                .Into("Documento_Tipo", New TValue(pDocumentoTipo))
                .Into("Bitacora_Fecha", New TValue(Now))

                ' Rows(0) requires the key to exist; with no matching row, the indexing throws and
                ' the method returns False through the Catch.
                .Into("Bitacora_Precio_Fijo", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio_Fijo")))

                .Into("Bit_Costo_Bruto_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Costo_Bruto")))
                ' _Cols.Costo_Bruto is written both as the new gross cost and as Bit_Ultimo_Costo
                ' below.
                .Into("Bit_Costo_Bruto", New TValue(_Cols.Costo_Bruto))

                .Into("Bit_Precio1_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio1")))
                .Into("Bit_Precio2_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio2")))
                .Into("Bit_Precio3_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio3")))
                .Into("Bit_Precio4_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio4")))
                .Into("Bit_Precio5_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio5")))
                .Into("Bit_Precio6_Ant", New TValue(QDatos.Data.Rows(0).Item("AxS_Precio6")))

                .Into("Bit_Precio1", New TValue(_Cols.Precio1))
                .Into("Bit_Precio2", New TValue(_Cols.Precio2))
                .Into("Bit_Precio3", New TValue(_Cols.Precio3))
                .Into("Bit_Precio4", New TValue(_Cols.Precio4))
                .Into("Bit_Precio5", New TValue(_Cols.Precio5))
                .Into("Bit_Precio6", New TValue(_Cols.Precio6))

                .Into("Bit_Margen1", New TValue(_Cols.Margen1))
                .Into("Bit_Margen2", New TValue(_Cols.Margen2))
                .Into("Bit_Margen3", New TValue(_Cols.Margen3))
                .Into("Bit_Margen4", New TValue(_Cols.Margen4))
                .Into("Bit_Margen5", New TValue(_Cols.Margen5))
                .Into("Bit_Margen6", New TValue(_Cols.Margen6))

                .Into("Bit_Precio_x_Empresa", New TValue(xPrecio_X_Empresa))
                .Into("Bit_Costo_x_Empresa", New TValue(xCosto_X_Empresa))
                .Into("Bit_Ultimo_Costo", New TValue(_Cols.Costo_Bruto))

                ' Receives the caller's user id, or -1 when the optional argument was left out.
                .Into("Usuario_Id", New TValue(pUsuario_Id))

                If Not .Execute Then Throw New Exception(.MSG_Error)

            End With

            IsCorrect = True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            IsCorrect = False
        End Try

        Return IsCorrect
    End Function
End Class
