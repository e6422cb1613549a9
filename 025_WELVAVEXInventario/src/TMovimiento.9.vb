' Writes the detail lines of an inventory movement into Mov_Inventario_Detalle and queues the
' matching stock entries, all through the connection of the current _Transaccion. Movement header
' values come from _Cols and line data from the "Detalle", "Recibidos" and "Encabezado" tables of
' _Data. Insertar_Detalle_Aplicado stores lines as "AP" and queues origin, transit and
' committed-stock entries. Insertar_Detalle_Aplicado_Recibido stores them as "RE" and posts an
' exit and an entry per line directly. Actualizar_Detalle_Recibido records received quantities and
' queues the reversing entries. Each returns False on failure, usually with _MsgError set and the
' message logged through Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TMovimiento
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Inserts one applied detail row per "Detalle" row and queues its inventory effects, stopping
    ''' at the first failure. Detalle_Id comes from cont, which starts at 1 and rises only after a
    ''' row is fully processed, so three rows get ids 1, 2 and 3. Rows inserted before a failure are
    ''' not removed here.
    ''' </summary>
    Private Function Insertar_Detalle_Aplicado(ByVal pCosteo_Sucursal As Boolean) As Boolean
        Dim ColInsert_Det As WELVAVEX.AccesoDatos.TInsert
        Dim Ditem As DataRow
        Try
            ' Detalle
            If Not IsNothing(_Data) Then
                ' One TInsert is reused for every row, so Clear at the start of each pass keeps
                ' the previous row's columns from being sent again.
                ColInsert_Det = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                Dim cont As Integer = 1
                ' Evaluated once before the loop because it depends only on the movement, not on
                ' the row.
                Dim lMovExpress As Boolean = ValidaMovimientoExpress()

                For Each Ditem In _Data.Tables("Detalle").Rows
                    ColInsert_Det.Clear()
                    ColInsert_Det.Table = "Mov_Inventario_Detalle"
                    ColInsert_Det.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    ColInsert_Det.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    ColInsert_Det.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    ColInsert_Det.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    ColInsert_Det.Into("Detalle_Id", New TValue(cont))
                    ColInsert_Det.Into("Articulo_Id", New TValue(Ditem("Articulo_Id")))
                    ColInsert_Det.Into("Detalle_Fecha", New TValue(Ditem("Detalle_Fecha")))
                    ColInsert_Det.Into("Detalle_Bulto", New TValue(Ditem("Detalle_Bulto")))
                    ColInsert_Det.Into("Detalle_Cantidad", New TValue(Ditem("Detalle_Cantidad")))
                    ColInsert_Det.Into("Detalle_Cantidad_Consignacion", New TValue(Ditem("Detalle_Cantidad_Consignacion")))
                    ColInsert_Det.Into("Detalle_Cantidad_Firme", New TValue(Ditem("Detalle_Cantidad_Firme")))
                    ColInsert_Det.Into("Detalle_Costo_Bruto_Unitario", New TValue(Ditem("Detalle_Costo_Bruto_Unitario")))
                    ColInsert_Det.Into("Detalle_Costo_Unitario", New TValue(Ditem("Detalle_Costo_Unitario")))
                    ColInsert_Det.Into("Detalle_Precio_Unitario", New TValue(Ditem("Detalle_Precio_Unitario")))
                    ColInsert_Det.Into("Detalle_SubTotal", New TValue(Ditem("Detalle_SubTotal")))
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Ant", New TValue(Ditem("Detalle_Costo_Unitario_Ant")))
                    ColInsert_Det.Into("Detalle_Costo_Bruto_Anterior", New TValue(Ditem("Detalle_Costo_Bruto_Anterior")))
                    ColInsert_Det.Into("Detalle_Estado", New TValue("AP"))
                    ' Both dollar costs are converted with _Moneda_Tipo_Cambio.Col.Monto, and that
                    ' same rate is stored in Detalle_Tipo_Cambio below, so each row keeps the rate
                    ' its dollar figures were derived from.
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                                                _Moneda_Tipo_Cambio.Col.Monto, Ditem("Detalle_Costo_Unitario"))))
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Ant_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                                            _Moneda_Tipo_Cambio.Col.Monto, Ditem("Detalle_Costo_Unitario_Ant"))))
                    ColInsert_Det.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                    ' On apply the received quantity is set equal to the moved quantity.
                    ColInsert_Det.Into("Detalle_Cantidad_Recibida", New TValue(Ditem("Detalle_Cantidad")))

                    ' A "Detalle" table without a Detalle_Exceso column makes the row lookup
                    ' throw, and the inner Catch then stores 0 instead of failing the whole
                    ' movement.
                    Try
                        ColInsert_Det.Into("Detalle_Exceso", New TValue(Ditem("Detalle_Exceso")))

                    Catch ex As Exception
                        ColInsert_Det.Into("Detalle_Exceso", New TValue(0))
                    End Try

                    ' The inventory queue entry is written only after the detail row is inserted.
                    ' It passes the origin branch and warehouse, the destination pair and the
                    ' applying user, so a False result stops the loop with earlier rows already
                    ' written.
                    If ColInsert_Det.Execute Then
                        If Insertar_Cola_Inventario(_Cols.Suc_Id, _Cols.Bodega_Id,
                                                    Ditem("Articulo_Id"),
                                                    Ditem("Detalle_Cantidad"),
                                                    Ditem("Detalle_Costo_Unitario"),
                                                    pCosteo_Sucursal,
                                                    _Cols.Suc_Destino,
                                                    _Cols.Bodega_Destino, _Cols.Usuario_Aplica) Then
                            ' Primero, Aplicar Movimiento en Sucursal         
                            If ((Not _Cols.Suc_Id = _Cols.Suc_Destino) And (Not _Cols.Suc_Destino = 0)) Then

                                ' Runs only when the destination branch is nonzero and differs
                                ' from the origin. With Suc_Id 1 and Suc_Destino 3, both the "GE"
                                ' and "LO" transit entries are queued; with Suc_Destino 0 or 1,
                                ' neither is. A failure of either entry returns False at once.
                                If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"),
                                                            Ditem("Detalle_Cantidad"), Ditem("Detalle_Costo_Unitario"),
                                                            "GE") Then

                                    Return False

                                End If

                                If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"),
                                                          Ditem("Detalle_Cantidad"), Ditem("Detalle_Costo_Unitario"),
                                                          "LO") Then

                                    Return False

                                End If

                            End If

                            ' For an express movement, committed stock is lowered at the origin
                            ' with the negated quantity ("TEA") and raised at the destination
                            ' ("TEF"). Moving 5 units queues -5 and +5. The results of these two
                            ' calls are not checked, so they cannot stop the loop.
                            If lMovExpress Then
                                Insertar_Cola_Comprometido(_Cols.Suc_Id, _Cols.Bodega_Id, Ditem("Articulo_Id"), Ditem("Detalle_Cantidad") * (-1), "TEA")
                                Insertar_Cola_Comprometido(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"), Ditem("Detalle_Cantidad"), "TEF")
                            End If
                        Else
                            Return False
                        End If
                        ' Reached only when the row and all its queue entries succeeded, so ids
                        ' stay consecutive for stored rows.
                        cont += 1
                    Else
                        ' Sends the insert error to the outer Catch, which logs it, sets _MsgError
                        ' and returns False.
                        Throw New Exception(ColInsert_Det.MSG_Error)
                    End If
                Next
                Return True
            Else
                ' _Data being Nothing is treated as a movement without lines.
                Metodos.Save_Msg(Me, "No hay Detalle", "Insertar_Detalle_Aplicado")
                _MsgError = "No hay Detalle"
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insertar_Detalle_Aplicado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts each "Detalle" row already in received state "RE" and posts two TColaInventario
    ''' entries per row, one leaving the origin and one entering pSuc_Destino/pBodega_Destino.
    ''' Unlike Insertar_Detalle_Aplicado, it does not call Insertar_Cola_Inventario and queues no
    ''' transit or committed entries; pCosteo_Sucursal is not read here.
    ''' </summary>
    Private Function Insertar_Detalle_Aplicado_Recibido(ByVal pSuc_Destino As Integer, ByVal pBodega_Destino As Integer, ByVal pCosteo_Sucursal As Boolean) As Boolean
        Dim ColCola_Inv As TColaInventario
        Dim ColInsert_Det As WELVAVEX.AccesoDatos.TInsert
        Dim Ditem As DataRow
        Try
            ' Detalle
            If Not IsNothing(_Data) Then
                ' One queue object is shared by both entries of every row, and its Col fields are
                ' assigned again before each Insert.
                ColCola_Inv = New TColaInventario(_Transaccion.Conexion)
                ColInsert_Det = New WELVAVEX.AccesoDatos.TInsert(_Transaccion.Conexion)
                Dim cont As Integer = 1

                For Each Ditem In _Data.Tables("Detalle").Rows
                    ColInsert_Det.Clear()
                    ColInsert_Det.Table = "Mov_Inventario_Detalle"
                    ColInsert_Det.Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    ColInsert_Det.Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    ColInsert_Det.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
                    ColInsert_Det.Into("Mov_Id", New TValue(_Cols.Mov_Id))
                    ColInsert_Det.Into("Detalle_Id", New TValue(cont))
                    ColInsert_Det.Into("Articulo_Id", New TValue(Ditem("Articulo_Id")))
                    ColInsert_Det.Into("Detalle_Fecha", New TValue(Ditem("Detalle_Fecha")))
                    ColInsert_Det.Into("Detalle_Bulto", New TValue(Ditem("Detalle_Bulto")))
                    ColInsert_Det.Into("Detalle_Cantidad", New TValue(Ditem("Detalle_Cantidad")))
                    ColInsert_Det.Into("Detalle_Cantidad_Consignacion", New TValue(Ditem("Detalle_Cantidad_Consignacion")))
                    ColInsert_Det.Into("Detalle_Cantidad_Firme", New TValue(Ditem("Detalle_Cantidad_Firme")))
                    ColInsert_Det.Into("Detalle_Costo_Bruto_Unitario", New TValue(Ditem("Detalle_Costo_Bruto_Unitario")))
                    ColInsert_Det.Into("Detalle_Costo_Unitario", New TValue(Ditem("Detalle_Costo_Unitario")))
                    ColInsert_Det.Into("Detalle_Precio_Unitario", New TValue(Ditem("Detalle_Precio_Unitario")))
                    ColInsert_Det.Into("Detalle_SubTotal", New TValue(Ditem("Detalle_SubTotal")))
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Ant", New TValue(Ditem("Detalle_Costo_Unitario_Ant")))
                    ColInsert_Det.Into("Detalle_Costo_Bruto_Anterior", New TValue(Ditem("Detalle_Costo_Bruto_Anterior")))
                    ColInsert_Det.Into("Detalle_Cantidad_Recibida", New TValue(Ditem("Detalle_Cantidad")))
                    ColInsert_Det.Into("Detalle_Estado", New TValue("RE"))
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                                                _Moneda_Tipo_Cambio.Col.Monto, Ditem("Detalle_Costo_Unitario"))))
                    ColInsert_Det.Into("Detalle_Costo_Unitario_Ant_Dolar", New TValue(_Moneda_Tipo_Cambio.Aplica_Cambio(_Cols.Emp_Id, _ParamEmpresa.Moneda_Local, _ParamEmpresa.Moneda_Dolar, 1,
                                                                                                            _Moneda_Tipo_Cambio.Col.Monto, Ditem("Detalle_Costo_Unitario_Ant"))))
                    ColInsert_Det.Into("Detalle_Tipo_Cambio", New TValue(_Moneda_Tipo_Cambio.Col.Monto))
                    If ColInsert_Det.Execute Then
                        ' Baja en Bodega Actual
                        With ColCola_Inv.Col
                            ' Exit entry, with the quantity negated and the average-cost
                            ' operation. A line of 5 units posts -5 at the origin, related to the
                            ' destination pair. The applying user is read from Mov_Usuario_Recibe
                            ' in the first "Encabezado" row, so that table must have at least one
                            ' row.
                            .Emp_id = _Cols.Emp_Id
                            .Suc_id = _Cols.Suc_Id
                            .Bodega_id = _Cols.Bodega_Id
                            .Articulo_id = Ditem("Articulo_Id")
                            .Documento_id = _Cols.Mov_Id
                            .Cantidad = Ditem("Detalle_Cantidad") * (-1)
                            .Documento_Tipo = "MTR"
                            .Operacion = TTipo_Operacion.costo_promedio_m
                            .Suc_Id_Relacion = pSuc_Destino
                            .Bodega_Id_Relacion = pBodega_Destino

                            .Usuario_Id_Aplica = _Data.Tables("Encabezado").Rows(0).Item("Mov_Usuario_Recibe")
                        End With
                        ' The result of Insert is not checked, so the loop continues regardless.
                        ColCola_Inv.Insert()

                        ' Alta en Bodega Seleccionada
                        With ColCola_Inv.Col
                            ' Entry entry for the same quantity at the chosen destination, related
                            ' back to the origin branch and warehouse.
                            .Emp_id = _Cols.Emp_Id
                            .Suc_id = pSuc_Destino
                            .Bodega_id = pBodega_Destino
                            .Articulo_id = Ditem("Articulo_Id")
                            .Cantidad = Ditem("Detalle_Cantidad")
                            ' Within one branch the entry carries no cost. Across branches it uses
                            ' entrada_costo and passes the line's unit cost as gross cost, net
                            ' cost and Total alike; Total is not multiplied by the quantity.
                            If _Cols.Suc_Id = _Cols.Suc_Destino Then
                                .Operacion = TTipo_Operacion.entrada
                            Else
                                .Operacion = TTipo_Operacion.entrada_costo
                                .Costo_Bruto = Ditem("Detalle_Costo_Unitario")
                                .Costo_Neto = Ditem("Detalle_Costo_Unitario")
                                .Total = Ditem("Detalle_Costo_Unitario")
                            End If
                            .Documento_id = _Cols.Mov_Id
                            .Documento_Tipo = "MTR"
                            .Suc_Id_Relacion = _Cols.Suc_Id
                            .Bodega_Id_Relacion = _Cols.Bodega_Id
                            .Usuario_Id_Aplica = _Data.Tables("Encabezado").Rows(0).Item("Mov_Usuario_Recibe")
                        End With
                        ColCola_Inv.Insert()
                        cont += 1
                        ' Cleared after each successful row, so a full run leaves _MsgError empty.
                        _MsgError = ""
                    Else
                        ' An insert failure here is logged and returned directly rather than
                        ' thrown as in Insertar_Detalle_Aplicado.
                        Metodos.Save_Msg(Me, ColInsert_Det.MSG_Error, "Insertar_Detalle_Aplicado_Recibido")
                        _MsgError = ColInsert_Det.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                Metodos.Save_Msg(Me, "No hay Detalle", "Insertar_Detalle_Aplicado_Recibido")
                _MsgError = "No hay Detalle"
                Return False
            End If

        Catch ex As Exception
            ' Logs with the exception's Source as the location instead of the method name.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Records the received quantity for each "Recibidos" row and queues entries that are opposite
    ''' in sign to those queued when the movement was applied. Rows are matched by company, branch,
    ''' warehouse, movement and article only, so every detail line of the same article in the
    ''' movement gets the same received quantity and "RE" state.
    ''' </summary>
    Private Function Actualizar_Detalle_Recibido(ByVal pCosteo_Sucursal As Boolean) As Boolean
        Dim ColCola_Inv As TColaInventario
        Dim ColUpdate_Det As WELVAVEX.AccesoDatos.TUpdate
        Dim Ditem As DataRow
        Try
            If Not IsNothing(_Data) Then
                ColCola_Inv = New TColaInventario(_Transaccion.Conexion)
                ColUpdate_Det = New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
                Dim cont As Integer = 1
                For Each Ditem In _Data.Tables("Recibidos").Rows
                    ColUpdate_Det.Clear()
                    ColUpdate_Det.Table = "Mov_Inventario_Detalle"
                    ' CDbl requires a numeric Detalle_Cantidad_Rec; a DBNull or non-numeric value
                    ' throws and ends in the outer Catch.
                    ColUpdate_Det.SetValue("Detalle_Cantidad_Recibida", New TValue(CDbl(Ditem("Detalle_Cantidad_Rec"))))
                    ColUpdate_Det.SetValue("Detalle_Estado", New TValue("RE"))
                    ColUpdate_Det.Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                    ColUpdate_Det.Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                    ColUpdate_Det.Where(New TField("Bodega_Id"), , New TValue(_Cols.Bodega_Id))
                    ColUpdate_Det.Where(New TField("Mov_Id"), , New TValue(_Cols.Mov_Id))
                    ColUpdate_Det.Where(New TField("Articulo_Id"), , New TValue(Ditem("Articulo_Id")))
                    ' The update must succeed before any queue entry is written. The inventory
                    ' entry then posts the negated received quantity at the destination branch and
                    ' warehouse, with the origin as relation and Usuario_Recibe as user; receiving
                    ' 4 units posts -4.
                    If ColUpdate_Det.Execute Then
                        ' Baja en Bodega Actual
                        If Insertar_Cola_Inventario(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"), Ditem("Detalle_Cantidad_Rec") * (-1), Ditem("Detalle_Costo_Unitario"),
                                                    pCosteo_Sucursal, _Cols.Suc_Id, _Cols.Bodega_Id, _Cols.Usuario_Recibe) Then

                            ' Uses the same nonzero, different-branch rule as applying, but passes
                            ' the negated received quantity. Applying 10 units queued +10 for "GE"
                            ' and "LO"; receiving 7 queues -7 for each.
                            If ((Not _Cols.Suc_Id = _Cols.Suc_Destino) And (Not _Cols.Suc_Destino = 0)) Then

                                If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"),
                                                             Ditem("Detalle_Cantidad_Rec") * (-1), Ditem("Detalle_Costo_Unitario"),
                                                             "GE") Then

                                    Return False

                                End If

                                If Not Insertar_Cola_Transito(_Cols.Suc_Destino, _Cols.Bodega_Destino, Ditem("Articulo_Id"),
                                                          Ditem("Detalle_Cantidad_Rec") * (-1), Ditem("Detalle_Costo_Unitario"),
                                                          "LO") Then

                                    Return False

                                End If

                            End If
                        Else
                            Return False
                        End If
                        ' cont is advanced per processed row but is not part of the update filter.
                        cont += 1
                    Else
                        Metodos.Save_Msg(Me, ColUpdate_Det.MSG_Error, "Actualizar_Detalle_Recibido")
                        _MsgError = ColUpdate_Det.MSG_Error
                        Return False
                    End If
                Next
                Return True
            Else
                ' Logged under "Modify" rather than this method's name.
                Metodos.Save_Msg(Me, "No hay Detalle", "Modify")
                _MsgError = "No hay Detalle"
                Return False
            End If

        Catch ex As Exception
            ' Any exception, including a missing "Recibidos" table or column, is logged and
            ' reported as False.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

End Class
