' Writes the lines of an inventory movement to the database and checks lot stock along the way.
' Each insert builds rows from the tables in the _Data DataSet, keyed by the company, branch,
' warehouse and movement id held in _Cols, and runs on _Transaccion.Conexion. The lot insert for
' an applied movement also creates missing Articulo_Lote rows and queues lot and committed
' quantities. Each method reports failure by returning False, putting the text in _MsgError and
' logging it with Save_Msg; rows written before a failure are not undone here.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TMovimiento
    Inherits TManagerTable

#Region "   [Propiedades]"

#End Region

#Region "   [Controladores de Inserciones]"
    ''' <summary>
    ''' Inserts one Mov_Inventario_Detalle row per row of the "Detalle" table, stopping at the first
    ''' failed insert. Returns True only when every row was written.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean

        Try

            If Not IsNothing(_Data) Then

                Dim insert As New TInsert(_Transaccion.Conexion)
                Dim dr_Art As DataRow
                ' Numbers the lines in table order: three Detalle rows get Detalle_Id 1, 2 and 3.
                ' It only advances after a successful insert, so ids stay consecutive.
                Dim Detalle_Id As Integer = 1

                ' One TInsert object is reused for all rows, so it is cleared before each row's
                ' columns are added.
                For Each dr_Art In _Data.Tables("Detalle").Rows
                    'Articulos.
                    insert.Clear()
                    insert.Table = "Mov_Inventario_Detalle"
                    insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    insert.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    insert.Into("Detalle_Id", New TValue(Detalle_Id))
                    insert.Into("Articulo_Id", New TValue(dr_Art("Articulo_Id")))
                    insert.Into("Detalle_Fecha", New TValue(dr_Art("Detalle_Fecha")))
                    insert.Into("Detalle_Bulto", New TValue(dr_Art("Detalle_Bulto")))
                    insert.Into("Detalle_Cantidad", New TValue(dr_Art("Detalle_Cantidad")))
                    insert.Into("Detalle_Cantidad_Consignacion", New TValue(dr_Art("Detalle_Cantidad_Consignacion")))
                    insert.Into("Detalle_Cantidad_Firme", New TValue(dr_Art("Detalle_Cantidad_Firme")))

                    insert.Into("Detalle_Costo_Bruto_Unitario", New TValue(dr_Art("Detalle_Costo_Bruto_Unitario")))
                    insert.Into("Detalle_Costo_Unitario", New TValue(dr_Art("Detalle_Costo_Unitario")))
                    insert.Into("Detalle_Precio_Unitario", New TValue(dr_Art("Detalle_Precio_Unitario")))
                    insert.Into("Detalle_SubTotal", New TValue(dr_Art("Detalle_SubTotal")))
                    insert.Into("Detalle_Costo_Unitario_Ant", New TValue(dr_Art("Detalle_Costo_Unitario_Ant")))
                    insert.Into("Detalle_Costo_Bruto_Anterior", New TValue(dr_Art("Detalle_Costo_Bruto_Anterior")))
                    insert.Into("Detalle_Estado", New TValue(dr_Art("Detalle_Estado")))
                    ' Both dollar cost columns pass the row's local cost through
                    ' _Moneda_Tipo_Cambio.Aplica_Cambio with the company's local and dollar
                    ' currencies and the current rate, and that same rate is stored in
                    ' Detalle_Tipo_Cambio.
                    insert.Into("Detalle_Costo_Unitario_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1.0, _Moneda_Tipo_Cambio.Col.Monto, dr_Art("Detalle_Costo_Unitario"))))
                    insert.Into("Detalle_Costo_Unitario_Ant_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1.0, _Moneda_Tipo_Cambio.Col.Monto, dr_Art("Detalle_Costo_Unitario_Ant"))))
                    insert.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))

                    ' Detalle_Exceso is optional in the source table. If the column is missing,
                    ' reading it throws before Into is called, so the catch adds the column once,
                    ' with 0.
                    Try
                        insert.Into("Detalle_Exceso", New TValue(dr_Art("Detalle_Exceso")))
                    Catch ex As Exception
                        insert.Into("Detalle_Exceso", New TValue(0))
                    End Try

                    ' A successful insert clears _MsgError so an error from an earlier call does
                    ' not linger.
                    If insert.Execute Then
                        Detalle_Id = Detalle_Id + 1
                        _MsgError = ""
                    Else
                        ' The first failing row ends the loop; later rows are not attempted.
                        Save_Msg(Me, insert.MSG_Error, "Insertar_Detalle")
                        _MsgError = insert.MSG_Error
                        Return False
                    End If

                Next

            Else
                ' Unlike the lot inserts, a missing DataSet counts as a failure here, because a
                ' movement needs its detail lines.
                Save_Msg(Me, "No hay Detalle", "Insertar_Detalle")
                _MsgError = "No hay Detalle"
                Return False
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Inserts one Mov_Inventario_Detalle_Lote row per row of the optional "DataMatrix" table,
    ''' reading the lot from "Lote" and the quantity from "Cantidad".
    ''' </summary>
    Private Function Insertar_Detalle_Lote() As Boolean

        Try

            If Not IsNothing(_Data) Then
                ' Without a "DataMatrix" table there are no lots to record, which is treated as
                ' success.
                If Not _Data.Tables.Contains("DataMatrix") Then Return True

                Dim insert As New TInsert(_Transaccion.Conexion)
                Dim dr_Art As DataRow
                Dim Detalle_Id As Integer = 1

                For Each dr_Art In _Data.Tables("DataMatrix").Rows
                    ' 1900-01-01 is the date stored for lots whose "Vence" flag is false; "Vence"
                    ' must parse as a Boolean or the row fails through the outer catch.
                    Dim dtFechaVencimiento As New DateTime(1900, 1, 1)
                    'Comprobamos si requiere fecha y la validamos
                    If Boolean.Parse(dr_Art("Vence")) Then
                        dtFechaVencimiento = dr_Art("Fecha_Vencimiento")
                    End If
                    'Articulos.
                    insert.Clear()
                    insert.Table = "Mov_Inventario_Detalle_Lote"
                    insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    insert.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    insert.Into("Articulo_Id", New TValue(dr_Art("Articulo_Id")))
                    insert.Into("Lote_Numero", New TValue(dr_Art("Lote")))
                    insert.Into("Lote_Cantidad", New TValue(dr_Art("Cantidad")))
                    insert.Into("Lote_Fecha_Vencimiento", New TValue(dtFechaVencimiento))
                    ' This method records _Cols.Usuario_Id, while the applied variant records
                    ' _Cols.Usuario_Aplica.
                    insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Id))
                    insert.Into("Fecha_Actualizacion", New TField("Getdate()"))
                    If insert.Execute Then
                        Detalle_Id = Detalle_Id + 1
                        _MsgError = ""
                    Else
                        Save_Msg(Me, insert.MSG_Error, "Insertar_Mov_Inventario_Detalle_Lote")
                        _MsgError = insert.MSG_Error
                        Return False
                    End If

                Next

            Else
                ' A missing DataSet is logged but still returns True, so a caller's save continues
                ' without lot rows.
                Save_Msg(Me, "No hay Mov_Inventario_Detalle_Lote", "Insertar_Mov_Inventario_Detalle_Lote")
                _MsgError = "No hay Mov_Inventario_Detalle_Lote"
                Return True
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Lot insert used when a movement is applied. For each "DataMatrix" row it may create the
    ''' Articulo_Lote record, writes the movement lot row, then queues the lot quantity. It accepts
    ''' either column naming: Lote/Cantidad or Lote_Numero/Lote_Cantidad.
    ''' </summary>
    Private Function Insertar_Detalle_Lote_Aplicado() As Boolean

        Try

            If Not IsNothing(_Data) Then
                If Not _Data.Tables.Contains("DataMatrix") Then Return True

                Dim insert As New TInsert(_Transaccion.Conexion)
                Dim dr_Art As DataRow
                Dim Detalle_Id As Integer = 1
                ' Evaluated once before the loop, since the result is the same for every row.
                Dim esMovExp As Boolean = ValidaMovimientoExpress()

                For Each dr_Art In _Data.Tables("DataMatrix").Rows

                    Dim sLote_Numero As String = ""
                    Dim nCantidad As Double = 0

                    ' The column check is on the table, so every row in one call is read with the
                    ' same naming.
                    If _Data.Tables("DataMatrix").Columns.Contains("Lote") Then
                        sLote_Numero = dr_Art("Lote")
                    Else
                        sLote_Numero = dr_Art("Lote_Numero")
                    End If

                    If _Data.Tables("DataMatrix").Columns.Contains("Cantidad") Then
                        nCantidad = dr_Art("Cantidad")
                    Else
                        nCantidad = dr_Art("Lote_Cantidad")
                    End If

                    ' For Tipo_Ajuste 1, 5 or 7, a lot that Existe_Articulo_Lote reports as absent
                    ' is created with Lote_Estado 1 before the movement row refers to it.
                    If _Cols.Tipo_Ajuste = 1 Or _Cols.Tipo_Ajuste = 5 Or _Cols.Tipo_Ajuste = 7 Then
                        If Not Existe_Articulo_Lote(dr_Art("Articulo_Id"), sLote_Numero) Then
                            Dim insertArtLote As New TInsert(_Transaccion.Conexion)
                            insertArtLote.Clear()
                            insertArtLote.Table = "Articulo_Lote"
                            insertArtLote.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                            insertArtLote.Into("Articulo_Id", New TValue(dr_Art("Articulo_Id")))
                            insertArtLote.Into("Lote_Numero", New TValue(sLote_Numero))
                            insertArtLote.Into("Lote_Estado", New TValue(1))
                            ' The new lot's expiry comes from Fecha_Expiracion when that column
                            ' exists (empty gives 1900-01-01). Otherwise it comes from
                            ' Fecha_Vencimiento (empty gives 1900-01-01), and then from
                            ' Lote_Fecha_Vencimiento.
                            If _Data.Tables("DataMatrix").Columns.Contains("Fecha_Expiracion") Then
                                Dim FechaVencimiento As DateTime = New DateTime(1900, 1, 1)
                                If dr_Art.Item("Fecha_Expiracion").ToString <> "" Then
                                    FechaVencimiento = dr_Art("Fecha_Expiracion")
                                End If
                                insertArtLote.Into("Lote_Fecha_Vencimiento", New TValue(FechaVencimiento))
                            Else
                                Dim FechaVencimiento As Date
                                If _Data.Tables("DataMatrix").Columns.Contains("Fecha_Vencimiento") Then
                                    If dr_Art.Item("Fecha_Vencimiento").ToString = "" Then
                                        FechaVencimiento = DateTime.Parse("1900-01-01")
                                    Else
                                        ' ToShortDateString drops the time part, and the string is
                                        ' converted back to a Date in the current culture, so the
                                        ' stored expiry has midnight as its time.
                                        FechaVencimiento = DateTime.Parse(dr_Art("Fecha_Vencimiento").ToString).ToShortDateString
                                    End If
                                Else
                                    FechaVencimiento = DateTime.Parse(dr_Art("Lote_Fecha_Vencimiento").ToString).ToShortDateString
                                End If
                                insertArtLote.Into("Lote_Fecha_Vencimiento", New TValue(FechaVencimiento))
                            End If
                            insertArtLote.Into("Lote_Fecha_Ingreso", New TField("Getdate()"))
                            ' A new lot starts with 1900-01-01 as its last entry and last exit
                            ' dates.
                            insertArtLote.Into("Lote_Fecha_Ultima_Entrada", New TValue("1900-01-01"))
                            insertArtLote.Into("Lote_Fecha_Ultima_Salida", New TValue("1900-01-01"))
                            insertArtLote.Into("Fecha_Actualizacion", New TField("Getdate()"))
                            insertArtLote.Into("Lote_Usuario_Modifica", New TValue(_Cols.Usuario_Id))
                            ' A failed lot creation stops the whole method before the movement row
                            ' for that lot is written.
                            If insertArtLote.Execute Then
                                _MsgError = ""
                            Else
                                Save_Msg(Me, insertArtLote.MSG_Error, "Insertar_Articulo_Lote")
                                _MsgError = insertArtLote.MSG_Error
                                Return False
                            End If
                        End If
                    End If


                    ' For a transfer, the lot's stock is checked against the quantity. The result
                    ' is only logged with Save_Msg; it does not set _MsgError or change what
                    ' follows.
                    If _Cols.Tipo_Ajuste = TTipoAjusteInventario.Traslado Then
                        If Not Existe_Existencias_Articulo_Lote(dr_Art("Articulo_Id").ToString, sLote_Numero, nCantidad) Then
                            Save_Msg(Me, "No se puede registrar una salida de un artículo que no tenga existencias", "Insertar_Articulo_Lote")
                        End If
                    End If

                    ' This initial value is replaced in every branch below before use.
                    Dim FechaVenc As DateTime = Now

                    'Articulos.
                    insert.Clear()
                    insert.Table = "Mov_Inventario_Detalle_Lote"
                    insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    insert.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    insert.Into("Articulo_Id", New TValue(dr_Art("Articulo_Id")))
                    insert.Into("Lote_Numero", New TValue(sLote_Numero))
                    insert.Into("Lote_Cantidad", New TValue(nCantidad))
                    ' The movement row takes its date from Fecha_Expiracion, then from
                    ' Fecha_Vencimiento when Fecha_Expiracion is empty, then from
                    ' Lote_Fecha_Vencimiento when neither column exists. If Fecha_Expiracion is
                    ' empty and Fecha_Vencimiento is missing or empty, the date is 1900-01-01.
                    If _Data.Tables("DataMatrix").Columns.Contains("Fecha_Expiracion") Then
                        If dr_Art("Fecha_Expiracion").ToString = "" Then
                            If _Data.Tables("DataMatrix").Columns.Contains("Fecha_Vencimiento") AndAlso dr_Art("Fecha_Vencimiento").ToString <> "" Then
                                FechaVenc = dr_Art("Fecha_Vencimiento")
                            Else
                                FechaVenc = New DateTime(1900, 1, 1)
                            End If
                        Else
                            FechaVenc = dr_Art("Fecha_Expiracion")
                        End If
                        insert.Into("Lote_Fecha_Vencimiento", New TValue(FechaVenc))
                    ElseIf _Data.Tables("DataMatrix").Columns.Contains("Fecha_Vencimiento") Then
                        If dr_Art("Fecha_Vencimiento").ToString = "" Then
                            FechaVenc = New DateTime(1900, 1, 1)
                        Else
                            FechaVenc = dr_Art("Fecha_Vencimiento")
                        End If
                        insert.Into("Lote_Fecha_Vencimiento", New TValue(FechaVenc))
                    Else
                        FechaVenc = dr_Art("Lote_Fecha_Vencimiento")
                        insert.Into("Lote_Fecha_Vencimiento", New TValue(FechaVenc))
                    End If

                    ' The applying user, not the creating user, is stored on the lot row.
                    insert.Into("Usuario_Id", New TValue(_Cols.Usuario_Aplica))
                    insert.Into("Fecha_Actualizacion", New TField("Getdate()"))
                    If insert.Execute Then
                        Dim nSaldoCantidades As Integer = 0
                        Dim nContador As Integer = 0
                        Dim dtFecha As New DateTime(1900, 1, 1)
                        Dim bResultado As Boolean

                        ' After the row is stored, the lot quantity and its expiry go to the
                        ' inventory lot queue together with source and destination branch and
                        ' warehouse. The queue call's result only decides whether the express step
                        ' runs; it never makes this method fail.
                        bResultado = Insertar_Cola_Inventario_Lotes(_Cols.Suc_Id, _Cols.Bodega_Id, dr_Art("Articulo_Id"), nCantidad, FechaVenc, nSaldoCantidades, dtFecha, nContador, 0, _Cols.Tipo_Id, _Cols.Suc_Destino, _Cols.Bodega_Destino, _Cols.Usuario_Aplica, sLote_Numero)
                        If bResultado Then
                            ' For an express movement the quantity moves between committed queues:
                            ' with nCantidad 10, the source gets -10 tagged "TEA" and the
                            ' destination gets +10 tagged "TEF".
                            If esMovExp Then
                                Insertar_Cola_Comprometido(_Cols.Suc_Id, _Cols.Bodega_Id, dr_Art("Articulo_Id"), nCantidad * -1, "TEA")
                                Insertar_Cola_Comprometido(_Cols.Suc_Destino, _Cols.Bodega_Destino, dr_Art("Articulo_Id"), nCantidad, "TEF")
                            End If
                        End If
                        Detalle_Id = Detalle_Id + 1
                        _MsgError = ""
                    Else
                        ' Only a failed movement row insert ends the method with False.
                        Save_Msg(Me, insert.MSG_Error, "Insertar_Mov_Inventario_Detalle_Lote")
                        _MsgError = insert.MSG_Error
                        Return False
                    End If

                Next


            Else
                Save_Msg(Me, "No hay Mov_Inventario_Detalle_Lote", "Insertar_Mov_Inventario_Detalle_Lote")
                _MsgError = "No hay Mov_Inventario_Detalle_Lote"
                Return True
            End If
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' True when the lot row for this company, branch, warehouse, article and lot has
    ''' AxL_Existencia at least the negated quantity. With pCantidad -4, stock must be 4 or more.
    ''' With pCantidad 4, any stock from -4 upward matches.
    ''' </summary>
    Private Function Existe_Existencias_Articulo_Lote(ByVal pArticulo As String, ByVal pLoteNumero As String, ByVal pCantidad As Double) As Boolean

        Try
            Dim qExistencias As New TQuery(_Transaccion.Conexion)
            qExistencias.Selected(New TField("A", "Articulo_Id", "Id"))
            qExistencias.From(New TFrom("Articulo_x_Bodega_x_Lote", "A", True))
            qExistencias.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            qExistencias.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            qExistencias.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            qExistencias.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(pArticulo))
            qExistencias.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TValue(pLoteNumero))
            qExistencias.Where(New TField("A", "AxL_Existencia"), OperadoresFiltros.MayorOIgual, New TValue(pCantidad * -1))
            ' Any matching row is enough; the selected Id is not read.
            If qExistencias.Open Then
                Return qExistencias.RowCount > 0
            Else
                ' A query or runtime error returns False, which reads the same as "no stock", with
                ' the reason kept in _MsgError.
                Save_Msg(Me, qExistencias.MSG_Error, "Existe_Existencias_Articulo_Lote")
                _MsgError = qExistencias.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Existe_Existencias_Articulo_Lote")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Reads Tipo_Suma_Inventario for the movement type in _Cols.Tipo_Id and returns it as a
    ''' Boolean.
    ''' </summary>
    Private Function ConsultarTipoSuma() As Boolean
        Dim qConsulta As New TQuery(_Transaccion.Conexion)
        qConsulta.Selected(New TField("A", "Tipo_Suma_Inventario", "Suma"))
        qConsulta.From(New TFrom("Tipo_Mov_Inventario", "A", True))
        qConsulta.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        qConsulta.Where(New TField("Tipo_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo_Id))
        If qConsulta.Open Then
            If qConsulta.Data.Rows.Count > 0 Then
                ' Only the first row is used; its value is converted implicitly to Boolean.
                Return qConsulta.Data.Rows(0)("Suma")
            End If
            ' A type with no row defaults to True.
            Return True
        End If

        ' A failed query is logged but still returns True, without setting _MsgError, so callers
        ' cannot tell a failure from a stored True.
        Save_Msg(Me, qConsulta.MSG_Error, "ConsultarTipoSuma")
        Return True
    End Function

#End Region

End Class
