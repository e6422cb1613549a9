' Turns one pending control row from a third-party interface into an applied inventory adjustment
' movement. It stops early when the adjustment log already holds the control's Referencia2, and
' otherwise resolves the movement type from Referencia3, which must be an addition or a
' subtraction. It then loads the delivery lines through pInterfaz and checks them against the
' control's line and item counts. One header row and one detail row per valid article are inserted
' and applied through TMovimiento, after which the control row is removed and a success entry is
' logged. Failures are written onto the control or delivery row, thrown, and turned into False by
' the catch block at the end.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES
Partial Public Class TInterfazCedi
    Inherits TControlBusiness
#Region "Metodos"
    Private Function Proceso_Recepcion_Ajuste_SELTAVEX(ByVal pInterfazMasiva As TCediInterfazMasiva, ByVal pInterfaz As TCediInterfaz, ByVal pDrControl As DataRow) As Boolean
        Try
            ' Counts delivery lines that failed the article lookup or the stock check; the
            ' movement is inserted only while this stays 0.
            Dim Error_Art = 0

            Dim TConteo As New TConteoEntrada(Me._Transaccion.Conexion)
            Dim Id_Empresa = pInterfazMasiva.ColsAjuste.Emp_Id
            Dim Id_Sucursal = pInterfazMasiva.ColsAjuste.Suc_Id
            Dim Id_Bodega = pInterfazMasiva.ColsAjuste.Bodega_Id

            Dim Bitacora_Mov As New TBitacoraInterfaz(Me._Transaccion.Conexion)
            ' This filter is used for the duplicate lookup below and is reused at the end, with
            ' the new movement id added, to write the success log entry.
            Dim PFBitacora As New WELVAVEX.AccesoTablas.ParamFilter
            PFBitacora.Empresa = Id_Empresa
            PFBitacora.Sucursal = Id_Sucursal
            PFBitacora.Bodega = Id_Bodega
            PFBitacora.TipoFiltro = TParam.Documento_Referencia
            PFBitacora.Estado = "1"
            PFBitacora.Filtrar_x_Tipo = True
            PFBitacora.Nombre = "MIN"
            PFBitacora.Filtro = "Documento_Referencia"
            ' Referencia2 carries the delivery number and is the key for the duplicate check.
            PFBitacora.Referencia = pDrControl.Item("Referencia2")
            If Bitacora_Mov.List(PFBitacora) = True Then
                'Si existe un Ajuste aplicado anteriormente con este numero de referencia
                'Debo Remover el movimiento y aplicarlo.
                pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "")
                ' Return Nothing in a Boolean function yields False, and this branch leaves
                ' _MsgError as it was.
                Return Nothing
            End If

            '---------------------------SE OBTIENE EL TIPO DE MOVIMIENTO -----------------------------------
            pInterfazMasiva.ColsTipoMovimiento.Emp_Id = Id_Empresa
            ' Referencia3 carries the movement type id; a non-numeric value makes CInt throw,
            ' which the catch block turns into False without a message on the control row.
            pInterfazMasiva.ColsTipoMovimiento.Tipo_Id = CInt(pDrControl("Referencia3"))
            If (pInterfazMasiva.Obtener_Tipo_Movimiento() = False) Then
                _MsgError = pInterfazMasiva.MSG_Error
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            End If
            If IsNothing(pInterfazMasiva.ColsTipoMovimiento) = True Then
                _MsgError = "Hubo un error al obtener el tipo de movimiento para la empresa: " & Id_Empresa.ToString
                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                Throw New Exception(_MsgError)
            Else
                ' Only addition and subtraction types are accepted because the loop below decides
                ' the sign of each quantity from this value alone.
                If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Suma Or pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Resta Then
                    'Bien
                Else
                    _MsgError = "Hubo un error, el tipo de movimiento no es el aceptado, movimiento: " & pInterfazMasiva.ColsTipoMovimiento.Tipo_Id.ToString
                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                    Throw New Exception(_MsgError)
                End If
            End If

            '--------------------------------FIN OBTENER TIPO DE MOVIMIENTO-------------------------------------

            Dim DtParam = pInterfaz.GenerarTablaEntrega
            ' The parameter row asks for delivery Referencia2 with request number Referencia3,
            ' pharmacy 0 and order type "A".
            Dim DrParam = DtParam.NewRow
            DrParam.Item("Numero_Entrega") = pDrControl.Item("Referencia2")
            DrParam.Item("ID_Farmacia") = 0
            DrParam.Item("Numero_Solicitud") = pDrControl.Item("Referencia3")
            DrParam.Item("Tipo_Pedido") = "A"
            DtParam.Rows.Add(DrParam)
            pInterfaz.Cols.Tables.Add(DtParam)

            ' The parameter table is added to pInterfaz.Cols so that List_Entrega_SELTAVEX can select
            ' the delivery by Referencia2 and Referencia3.
            If pInterfaz.List_Entrega_SELTAVEX = False Then
                Throw New Exception(pInterfaz.MSG_Error)
            Else
                ' If List_Entrega_SELTAVEX succeeds but returns no delivery table, nothing is
                ' processed and the function still returns True.
                If pInterfaz.Data.Tables.Contains("LORLEREN_SELTAVEX_ENV_ENTREGA") = True Then
                    ' Example: the control announces 4 lines but the delivery table holds 3 rows,
                    ' so the line-count error below is raised.
                    If pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows.Count = CInt(pDrControl.Item("Cantidad_Lineas")) Then

                        ' Only the first delivery row's Cantidad_Items is compared, and only an
                        ' excess over the control's value is rejected; a smaller or equal count
                        ' passes.
                        If Not (pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows(0).Item("Cantidad_Items")) <= (pDrControl.Item("Cantidad_Items")) Then
                            _MsgError = "La cantidad de items de la entrega no concuerda con la interfaz, no se puede procesar."
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                            Throw New Exception(_MsgError)
                        End If
                        Dim DetMovimiento = GenerarTablaMovimientoDetalle()
                        Dim DrDetalle As DataRow
                        Dim Total, Subtotal, Cantidad, Costo_Unitario As Double
                        Subtotal = 0
                        Total = 0
                        Cantidad = 0
                        ' A failed line gets its own message and the loop continues, so every bad
                        ' line in the delivery is marked before the movement is skipped.
                        For Each DrEntrega As DataRow In pInterfaz.Data.Tables("LORLEREN_SELTAVEX_ENV_ENTREGA").Rows
                            Dim Param = New WELVAVEX.AccesoTablas.ParamFilter
                            Param.Empresa = Id_Empresa
                            Param.Sucursal = Id_Sucursal
                            Param.Articulo = CStr(DrEntrega.Item("ID_Producto"))
                            Param.Bodega = Id_Bodega
                            ' The absolute value discards the sign sent by the interface, so the
                            ' movement type alone sets it: -5 or 5 becomes 5 for an addition and
                            ' -5 for a subtraction.
                            Cantidad = Math.Abs(DrEntrega.Item("Cantidad_Entregada"))
                            Dim DtArticulo = Articulo_ListKey(Param)
                            If IsNothing(DtArticulo) = True Then
                                _MsgError = "Hubo un error al obtener el artículo: " & DrEntrega.Item("ID_Producto").ToString
                                pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, DrEntrega)
                                Error_Art += 1
                            Else
                                ' For a subtraction, the negated quantity is added to available
                                ' stock (Existencia minus Comprometido). Example: 10 on hand, 4
                                ' committed, adjustment -8 gives 6 - 8 = -2, which fails the check
                                ' below.
                                If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Resta Then
                                    Cantidad = (Cantidad * -1)
                                End If
                                'OBTENER EXISTENCIAS------------------------
                                If pInterfazMasiva.ColsTipoMovimiento.Tipo_Movimiento = Tipo_Mov_Clasificacion.Resta AndAlso ((DtArticulo.Existencia - DtArticulo.Comprometido) + Cantidad) < 0 Then
                                    'Ajuste Egreso
                                    _MsgError = "La existencia es menor a la cantidad del ajuste"
                                    ' The shortage is recorded on the delivery row, not on the
                                    ' control, and counted as an article error.
                                    pInterfaz.Modify_Mensaja_Error_Entrega_SELTAVEX(_MsgError, DrEntrega)
                                    Error_Art += 1
                                Else
                                    DrDetalle = DetMovimiento.NewRow
                                    ' The formatted string is converted back to Double, rounding
                                    ' the cost to two decimals, e.g. 12.3456 becomes 12.35; the
                                    ' bruto and previous-cost columns keep the unrounded
                                    ' Costo_Actual.
                                    Costo_Unitario = Format(DtArticulo.Costo_Actual, "###,##0.00")

                                    DrDetalle.Item("Emp_Id") = Id_Empresa
                                    DrDetalle.Item("Suc_Id") = Id_Sucursal
                                    DrDetalle.Item("Bodega_Id") = Id_Bodega
                                    DrDetalle.Item("Mov_Id") = 0
                                    DrDetalle.Item("Detalle_Id") = 0
                                    DrDetalle.Item("Articulo_Id") = DrEntrega.Item("ID_Producto")
                                    DrDetalle.Item("Articulo_Nombre") = DtArticulo.Articulo_Nombre
                                    DrDetalle.Item("Detalle_Fecha") = Now
                                    DrDetalle.Item("Detalle_Bulto") = 0
                                    DrDetalle.Item("Detalle_Cantidad") = Cantidad
                                    DrDetalle.Item("Detalle_Cantidad_Rec") = Cantidad
                                    DrDetalle.Item("Detalle_Cantidad_Consignacion") = 0
                                    DrDetalle.Item("Detalle_Cantidad_Firme") = Cantidad
                                    DrDetalle.Item("Detalle_Costo_Bruto_Unitario") = DtArticulo.Costo_Actual
                                    DrDetalle.Item("Detalle_Costo_Unitario") = Costo_Unitario
                                    DrDetalle.Item("Detalle_Precio_Unitario") = DtArticulo.Precio
                                    ' Uses the signed quantity, so subtraction lines carry
                                    ' negative subtotals, e.g. 12.35 * -4 = -49.40.
                                    DrDetalle.Item("Detalle_SubTotal") = Costo_Unitario * Cantidad
                                    DrDetalle.Item("Detalle_Costo_Unitario_Ant") = DtArticulo.Costo_Actual
                                    DrDetalle.Item("Detalle_Costo_Bruto_Anterior") = 0.0
                                    DrDetalle.Item("Detalle_Estado") = "GU"
                                    DrDetalle.Item("Articulo_Codigo_Principal") = DtArticulo.Codigo_Principal
                                    DrDetalle.Item("Articulo_Decimales") = DtArticulo.Articulo_Decimales
                                    DrDetalle.Item("Detalle_Exceso") = 0
                                    DetMovimiento.Rows.Add(DrDetalle)

                                    ' Total sums price times quantity and Subtotal sums rounded
                                    ' cost times quantity; both are signed and feed the header's
                                    ' price total and cost totals.
                                    Total += (DtArticulo.Precio * Cantidad)
                                    Subtotal += (Costo_Unitario * Cantidad)

                                End If
                            End If
                        Next
                        '-------------------------------------------------------------------
                        Subtotal = Format(Subtotal, "###,##0.00")
                        '---------------------------------------------------------------
                        Dim DtMovimiento = GenerarTablaMovimientoEncabezado()
                        ' The header row is filled completely before it is added; Mov_Subtotal and
                        ' Mov_Total both receive the rounded cost subtotal.
                        Dim DrMov = DtMovimiento.NewRow
                        DrMov.Item("Emp_Id") = Id_Empresa
                        DrMov.Item("Suc_Id") = Id_Sucursal
                        DrMov.Item("Bodega_Id") = Id_Bodega
                        DrMov.Item("Mov_Id") = 0
                        DrMov.Item("Tipo_Id") = pInterfazMasiva.ColsTipoMovimiento.Tipo_Id
                        DrMov.Item("Usuario_Id") = 3
                        DrMov.Item("Suc_Destino") = 0
                        DrMov.Item("Bodega_Destino") = 0
                        DrMov.Item("Mov_Tipo_Ajuste") = 1
                        DrMov.Item("Mov_Subtotal") = Subtotal
                        DrMov.Item("Mov_Total") = Subtotal
                        DrMov.Item("Mov_Precio_Total") = Total
                        DrMov.Item("Mov_Comentario") = "Creado a partir de Interfaz Tercero"
                        DrMov.Item("Mov_Utilizado") = 0
                        DrMov.Item("Mov_Interbodega") = 0
                        DrMov.Item("Mov_Aplicar_Consignacion") = 0
                        DrMov.Item("Mov_Usuario_Aplica") = 3
                        DrMov.Item("Mov_Usuario_Anula") = 0
                        DrMov.Item("Mov_Usuario_Recibe") = 0
                        DrMov.Item("Mov_Estado") = "GU"
                        DrMov.Item("Mov_Fecha") = Now
                        DrMov.Item("Mov_Fecha_Aplicado") = Now
                        DrMov.Item("Mov_Fecha_Anulado") = CDate("1900-01-01")
                        DrMov.Item("Mov_Fecha_Despachado") = CDate("1900-01-01")
                        DrMov.Item("Mov_Fecha_Impreso") = CDate("1900-01-01")
                        DrMov.Item("Mov_Fecha_Ingreso") = CDate("1900-01-01")
                        DrMov.Item("Mov_Fecha_Recibido") = CDate("1900-01-01")
                        DrMov.Item("Mov_Origen") = ""
                        ' Clearing first ensures the header table holds exactly one row, the one
                        ' just filled.
                        DtMovimiento.Rows.Clear()
                        DtMovimiento.Rows.Add(DrMov)
                        '-------PREPARACION DE INFORMACION PARA EL MOVIMIENTO-----------------------------
                        Dim Movimiento = New TMovimiento(Me._Transaccion.Conexion, True)
                        ' The header table is added before the detail table, and both reach
                        ' TMovimiento as a single DataSet.
                        Dim DS As Object = New DataSet
                        DS.Tables.Add(DtMovimiento)
                        DS.Tables.Add(DetMovimiento)
                        Movimiento.Data = DS
                        ' With any article error nothing is inserted; the control row gets
                        ' "Detalle con errores", no exception is thrown, and the function returns
                        ' True.
                        If Error_Art = 0 Then
                            If Movimiento.Insert = False Then
                                pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Error al insertar el movimiento " & Movimiento.MSG_Error, pDrControl)
                                Throw New Exception(Movimiento.MSG_Error)
                            Else
                                'Debo modificar el estado del documento
                                DrMov.Item("Mov_Estado") = "AP"
                                ' AcceptChanges marks the header row Unchanged after its state is
                                ' set to applied.
                                DrMov.AcceptChanges()
                                ' A failed apply records the message on the control row and stops
                                ' processing, so the control is kept and no success is logged.
                                If Movimiento.Aplicar = False Then
                                    ' A failed apply leaves the inserted movement in place; the
                                    ' control row is kept and the exception ends processing.
                                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(Movimiento.MSG_Error, pDrControl)
                                    Throw New Exception(Movimiento.MSG_Error)
                                End If
                                'Modico el estado del control a proceso

                                If pInterfaz.Remove_Control_Entrega_SELTAVEX(pDrControl, "") = False Then
                                    ' The control row is removed only after the movement is
                                    ' applied, so a failure before this point leaves it pending.
                                    pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(pInterfaz.MSG_Error, pDrControl)
                                    Throw New Exception(pInterfaz.MSG_Error)
                                End If
                                '------------------------BITACORA AJUSTES---------------------------------------
                                PFBitacora.Id = Movimiento.Col.Mov_Id
                                ' The log entry uses the same company, branch, warehouse and
                                ' Referencia2 filter as the duplicate check, now tied to the new
                                ' movement id, so the check at the top can find it.
                                Insertar_CEDI_Bitacora_Interfaz("Se ha recibido el ajuste desde interfaz tercero de manera exitosa.", "EX", PFBitacora)
                            End If
                        Else
                            pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX("Detalle con errores", pDrControl)

                        End If
                        Error_Art = 0
                    Else
                        ' Reached when the delivery row count differs from Cantidad_Lineas in
                        ' either direction.
                        _MsgError = "La cantidad de líneas de la entrega no concuerda con la interfaz, no se puede procesar."
                        pInterfaz.Modify_Mensaja_Error_Control_SELTAVEX(_MsgError, pDrControl)
                        Throw New Exception(_MsgError)
                    End If
                End If
            End If
            Return True
        Catch ex As Exception
            ' Every exception thrown above ends here. The message is saved through
            ' Metodos.Save_Msg and copied into _MsgError, and the caller gets False.
            Metodos.Save_Msg(Me, ex.Message(), ex.Source())
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
