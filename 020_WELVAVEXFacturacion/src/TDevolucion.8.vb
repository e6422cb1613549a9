' Records a sales return (devolución) for the TDevolucion class, with every write sent through the
' connection of the object's current transaction. The header goes to Factura_Devolucion and the
' tax lines go to Ticket_Detalle_Servicio_Impuesto. The return is then passed to receivables
' through TInterface_CXC and the PV_Interface_Notas_SAP procedure, and an inventory movement is
' built from the return's lines. All steps read the shared _Data DataSet (tables Devolucion,
' Encabezado, Detalle and, optionally, Servicio_Impuesto) together with _Dev_Id and _TipoDoc_Id.
' Each step reports failure by returning False and filling _MsgError instead of throwing.
' Insertar_Movimiento_Inventario must load _ParamSuc and _RegCaja before it calls
' Crear_Tablas_Movimiento, because that builder reads both.
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Inventario
Imports Welvavex.Parametros
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports NReco.PdfGenerator
Imports System.Drawing.Imaging
Imports System.Drawing
Imports WELVAVEX.MENSAJES

Partial Public Class TDevolucion
    Inherits TManagerTable


#Region "Declaraciones Pricipales"

#End Region

#Region "Guardar"
    ''' <summary>
    ''' Inserts one Ticket_Detalle_Servicio_Impuesto row for each row in the Servicio_Impuesto table
    ''' and returns True only when every insert succeeds.
    ''' </summary>
    Protected Function Insertar_Detalle_Servicio_Impuesto() As Boolean
        Try
            Dim vReg As DataRow

            Dim vNumReg As Integer = 0
            Dim sqlAdd As New TInsert(Me._Transaccion.Conexion)

            ' The tax table is optional; when the DataSet lacks it, nothing is written and the
            ' method returns True.
            If _Data.Tables.Contains("Servicio_Impuesto") Then
                For Each vReg In _Data.Tables("Servicio_Impuesto").Rows
                    ' A single TInsert is reused for every row, so it is cleared first to drop the
                    ' previous row's table and columns.
                    sqlAdd.Clear()
                    vNumReg = vNumReg + 1
                    sqlAdd.Table = "Ticket_Detalle_Servicio_Impuesto"

                    sqlAdd.Into("Emp_Id", New TValue(vReg("Emp_Id")))

                    sqlAdd.Into("TipoDoc_id", New TValue(vReg("TipoDoc_id")))

                    sqlAdd.Into("Suc_Id", New TValue(vReg("Suc_Id")))

                    sqlAdd.Into("Caja_Id", New TValue(vReg("Caja_Id")))

                    ' Factura_Id is filled from _Dev_Id, not from the row, so the tax lines are
                    ' keyed to the return being saved.
                    sqlAdd.Into("Factura_Id", New TValue(_Dev_Id))

                    sqlAdd.Into("Servicio_Id", New TValue(vReg("Servicio_Id")))

                    sqlAdd.Into("Impuesto_Id", New TValue(vReg("Impuesto_Id")))

                    sqlAdd.Into("Impuesto_Porc", New TValue(vReg("Impuesto_Porc")))

                    sqlAdd.Into("Impuesto_Monto", New TValue(vReg("Impuesto_Monto")))

                    ' The first failed insert stops the loop; rows inserted before it are not
                    ' undone here, and the message includes the generated SQL for diagnosis.
                    If sqlAdd.Execute = False Then
                        _MsgError = "Servicio_Impuesto " & sqlAdd.MSG_Error & " " & sqlAdd.SQL
                        Return False
                    End If
                Next

            End If
            Return True
        Catch ex As Exception
            ' Unexpected errors are logged through Save_Msg and turned into a False result, so
            ' callers only need to check the Boolean and _MsgError.
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "Servicio_Impuesto " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the return header to Factura_Devolucion, taking the return number and document type
    ''' from the object's fields and the remaining values from the Devolucion row.
    ''' </summary>
    Protected Function Insertar_Devolucion() As Boolean
        Try


            Dim vReg As DataRow
            Dim sqlAdd As New TInsert(_Transaccion.Conexion)

            ' The Return inside the loop means only the first Devolucion row is ever inserted.
            ' With no rows, the loop is skipped and the function ends without a Return, so it
            ' yields False and leaves _MsgError unchanged.
            For Each vReg In _Data.Tables("Devolucion").Rows 'Solo se ejecuta para el Encabezado

                sqlAdd.Clear()
                sqlAdd.Table = "Factura_Devolucion" 'Nombre de la tabla Devolucion en la base de datos

                sqlAdd.Into("Emp_Id", New TValue(vReg("Emp_Id")))

                ' The document type and the return id (Devolucion_Id below) come from _TipoDoc_Id
                ' and _Dev_Id, so they must be set before this runs.
                sqlAdd.Into("TipoDoc_id", New TValue(_TipoDoc_Id))

                sqlAdd.Into("Suc_Id", New TValue(vReg("Suc_Id")))

                sqlAdd.Into("Caja_Id", New TValue(vReg("Caja_Id")))

                sqlAdd.Into("Devolucion_Id", New TValue(_Dev_Id))

                sqlAdd.Into("SubDoc_id", New TValue(vReg("SubDoc_id")))
                sqlAdd.Into("Devolucion_Numero", New TValue(vReg("Devolucion_Numero"))) ' Numero que se imprime en Recibo

                sqlAdd.Into("Serie_id", New TValue(vReg("Serie_id")))

                sqlAdd.Into("Resolucion_id", New TValue(vReg("Resolucion_id")))

                ' The *_Factura columns copy the key and numbering of the original invoice, which
                ' links the return to the sale it reverses.
                sqlAdd.Into("TipoDoc_Factura", New TValue(vReg("TipoDoc_Factura")))


                sqlAdd.Into("Suc_Factura", New TValue(vReg("Suc_Factura")))
                sqlAdd.Into("Caja_Factura", New TValue(vReg("Caja_Factura")))

                sqlAdd.Into("Factura_Id", New TValue(vReg("Factura_Id"))) ' Numero que se imprime en Recibo

                sqlAdd.Into("SubDoc_id_Factura", New TValue(vReg("SubDoc_id_Factura")))
                sqlAdd.Into("Factura_Numero", New TValue(vReg("Factura_Numero")))

                sqlAdd.Into("Serie_id_Factura", New TValue(vReg("Serie_id_Factura")))

                sqlAdd.Into("Resolucion_id_Factura", New TValue(vReg("Resolucion_id_Factura")))

                sqlAdd.Into("Cliente_Id", New TValue(vReg("Cliente_Id")))
                ' The return date comes from _Cols.Fecha rather than from the row.
                sqlAdd.Into("Devolucion_Fecha", New TValue(_Cols.Fecha))

                ' The row's Total, Saldo and Gastado columns are stored under the Devolucion_
                ' prefixed names.
                sqlAdd.Into("Devolucion_Total", New TValue(vReg("Total")))
                sqlAdd.Into("Devolucion_Saldo", New TValue(vReg("Saldo")))
                sqlAdd.Into("Devolucion_Gastado", New TValue(vReg("Gastado")))
                sqlAdd.Into("Cierre_Id", New TValue(vReg("Cierre_Id")))
                sqlAdd.Into("Operacion_Id", New TValue(vReg("Operacion_Id")))

                sqlAdd.Into("Devolucion_Efectivo", New TValue(vReg("Devolucion_Efectivo")))
                sqlAdd.Into("Factura_Folio_Electronico", New TValue(vReg("Factura_Folio_Electronico"))) ' Numero de la FE
                sqlAdd.Into("Factura_SubDoc_Tipo_Consecutivo", New TValue(vReg("Factura_SubDoc_Tipo_Consecutivo")))

                sqlAdd.Into("Factura_Identificador_FE", New TValue(vReg("Factura_Identificador_FE")))


                If sqlAdd.Execute = True Then
                    Return True
                Else
                    _MsgError = "Devolucion " & sqlAdd.MSG_Error & sqlAdd.SQL
                    Return False
                End If
            Next

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            _MsgError = "Devolucion " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Saves the caja's current return counter (_Caja.Col.Devolucion) back to the Caja table so the
    ''' next return gets the next number.
    ''' </summary>
    Private Function Modificar_Consecutivo_Devolucion() As Boolean
        Try

            Dim vMod As New TUpdate(Me._Transaccion.Conexion)
            vMod.Table = "Caja"

            vMod.SetValue("Caja_Devolucion", New TValue(_Caja.Col.Devolucion))

            ' The update is limited by the full caja key (company, branch, caja), so only that one
            ' caja's counter changes.
            vMod.Where(New TField("Emp_Id"), , New TValue(_Caja.Col.Emp_Id))
            vMod.Where(New TField("Suc_Id"), , New TValue(_Caja.Col.Suc_Id))
            vMod.Where(New TField("Caja_Id"), , New TValue(_Caja.Col.Caja_Id))

            If vMod.Execute() = True Then
                Return True
            Else
                _MsgError = vMod.MSG_Error
                Return False
            End If
        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)

            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the return to accounts receivable through TInterface_CXC.
    ''' </summary>
    Protected Function Insertar_Devolucion_CXC() As Boolean
        Try

            Dim vInterface As New TInterface_CXC
            ' The interface gets a copy of _Data, so nothing it changes in its tables affects this
            ' object's DataSet.
            vInterface.Data = _Data.Copy
            vInterface.Numero_Devolucion = _Dev_Id
            vInterface.TipoDoc_Devolucion = _TipoDoc_Id
            vInterface.Paso_Devoluciones_A_CXC()

            ' Success is reported unless Paso_Devoluciones_A_CXC throws.
            Return True

        Catch ex As Exception

            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)

            _MsgError = "Devoluciones en CXC " & ex.Message


            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the PV_Interface_Notas_SAP stored procedure on the transaction's connection for the
    ''' document identified by _Cols.
    ''' </summary>
    Protected Function Insertar_Devolucion_CXC_SAP() As Boolean
        Try
            Dim sP_SAP As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            sP_SAP.SpName = "PV_Interface_Notas_SAP"
            ' Parameters are positional: company, document type, branch, caja, document id and
            ' user, in that order.
            sP_SAP.Param(New TValue(_Cols.Emp_Id))
            sP_SAP.Param(New TValue(_Cols.TipoDoc_id))
            sP_SAP.Param(New TValue(_Cols.Suc_Id))
            sP_SAP.Param(New TValue(_Cols.Caja_Id))
            sP_SAP.Param(New TValue(_Cols.Factura_Id))
            sP_SAP.Param(New TValue(_Cols.Usuario_Id))
            If Not sP_SAP.Execute Then
                ' A failed execution is thrown so that it reaches the same Catch and gets the same
                ' message prefix.
                Throw New Exception(sP_SAP.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            ' Unlike the other steps, this path does not log through Save_Msg; it only fills
            ' _MsgError.
            _MsgError = "Facturas en CXC " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides from the subdocument's behaviour whether the return moves stock, then builds and
    ''' applies that movement.
    ''' </summary>
    Protected Function Insertar_Movimiento_Inventario() As Boolean
        Try
            Dim vRegEncabezado As DataRow = Nothing

            ' Both tables must hold at least one row; if either is empty, Rows(0) throws and the
            ' Catch returns False.
            vRegEncabezado = _Data.Tables("Encabezado").Rows(0)
            Dim vRegFactura As DataRow = _Data.Tables("Devolucion").Rows(0)

            Dim vSubDoc As New WELVAVEX.Catalogos.TSubDocumento(Me._Transaccion.Conexion)
            vSubDoc.Col.Emp_Id = vRegEncabezado("Emp_Id")
            vSubDoc.Col.Doc_Id = _TipoDoc_Id
            vSubDoc.Col.SubDoc_Id = vRegEncabezado("SubDoc_id")
            ' If the subdocument is not found, the function sets _MsgError and returns False.
            If vSubDoc.ListKey = True Then
                ' _ParamSuc and _RegCaja are loaded here because Crear_Tablas_Movimiento reads the
                ' damaged-goods warehouse, the default movement types and the caja's invoicing
                ' warehouse from them.
                _ParamSuc = New TParametrosSucursal(Me._Transaccion.Conexion)
                _ParamSuc.Load(vRegEncabezado("Emp_id"), vRegEncabezado("Suc_id"))
                Dim vcaja As New WELVAVEX.Catalogos.TCaja(Me._Transaccion.Conexion)
                vcaja.Col.Emp_Id = vRegEncabezado("Emp_Id")
                vcaja.Col.Suc_Id = vRegEncabezado("Suc_Id")
                vcaja.Col.Caja_Id = vRegEncabezado("Caja_Id")
                ' If the caja is not found, _RegCaja keeps whatever value it held before this
                ' call.
                If vcaja.ListKey = True Then
                    _RegCaja = vcaja.Col
                End If
                Select Case vSubDoc.Col.Comportamiento
                    Case TRegSubDocumento.tipoComportamiento.Devolución
                        ' A return moves stock only when the caja does not already invoice from
                        ' the damaged-goods warehouse and the invoice document type is not 2. VB's
                        ' And evaluates both operands.
                        If Not (_RegCaja.Bodega_Factura = _ParamSuc.Param.Bodega_Danado) And vRegFactura("TipoDoc_Factura") <> 2 Then
                            Dim vMov As New TMovimiento(Me._Transaccion.Conexion, True) 'Devolucion al punto de venta
                            Dim vDsMov As DataSet = Crear_Tablas_Movimiento(False) 'no es salida
                            vMov.Data = vDsMov

                            ' The movement is built as an inbound transfer (pEsSalida False), and
                            ' Aplicar_Recibir's result is returned directly.
                            Return vMov.Aplicar_Recibir(True)
                        End If
                        Return True
                    ' A loan is posted as an outbound movement: it is inserted first and then
                    ' applied.
                    Case TRegSubDocumento.tipoComportamiento.Préstamo 'Salida
                        Dim vMov As New TMovimiento(Me._Transaccion.Conexion, False)
                        Dim vDsMov As DataSet = Crear_Tablas_Movimiento(True) 'es salida
                        vMov.Data = vDsMov
                        If vMov.Insert Then
                            ' The state is set to AP in the movement's own data before Aplicar, so
                            ' the movement is applied without staying in the GU state that
                            ' Crear_Tablas_Movimiento gave it.
                            vMov.Data.Tables("Encabezado").Rows(0)("Mov_Estado") = "AP" 'Se aplica automaticamente sin generar el estado GU
                            If vMov.Aplicar = False Then
                                Call Save_Msg(Me, vMov.MSG_Error, "Insertar_Movimiento_Inventario")
                                _MsgError = vMov.MSG_Error
                                Return False
                            Else
                                Return True
                            End If
                        Else
                            Call Save_Msg(Me, vMov.MSG_Error, "Insertar_Movimiento_Inventario")
                            _MsgError = vMov.MSG_Error
                            Return False
                        End If
                    ' Any other subdocument behaviour leaves inventory untouched and counts as
                    ' success.
                    Case Else
                        Return True
                End Select
            Else
                _MsgError = "Subdocumento no encontrado"
                Return False
            End If


        Catch ex As Exception
            _MsgError = ex.Message

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a "Movimientos" DataSet with one header row and one detail row per Detalle line,
    ''' signing quantities and amounts by pEsSalida.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento(pEsSalida As Boolean) As DataSet

        Dim vDsMov As New DataSet("Movimientos")
        Dim vTbEncabezadoMov As DataTable = GenerarTablaEncabezado()
        Dim vTbDetalleMov As DataTable = GenerarTablaDetalle()

        Dim vRegEncabezado As DataRow = Nothing
        Dim vRegMov As DataRow = Nothing
        Dim vRegDetalle As DataRow = Nothing
        Dim vArticuloPorBodega As New WELVAVEX.Catalogos.TArticuloXBodega(Me._Transaccion.Conexion)


        vRegEncabezado = _Data.Tables("Encabezado").Rows(0)

        vRegMov = vTbEncabezadoMov.NewRow
        vRegMov("Emp_Id") = vRegEncabezado("Emp_Id")
        vRegMov("Suc_Id") = vRegEncabezado("Suc_Id")

        ' The header warehouse is always the caja's invoicing warehouse.
        vRegMov("Bodega_Id") = _RegCaja.Bodega_Factura
        vRegMov("Mov_Id") = 0


        vRegMov("Usuario_Id") = vRegEncabezado("Usuario_Id") ' Usuario_Id
        ' For an outbound movement, the cost is negated: a header Costo of 50 gives Mov_Subtotal
        ' and Mov_Total of -50, with no destination branch or warehouse.
        If pEsSalida Then
            vRegMov("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Salida
            vRegMov("Bodega_Destino") = 0
            vRegMov("Mov_Tipo_Ajuste") = 1
            vRegMov("Suc_Destino") = 0
            vRegMov("Mov_Subtotal") = vRegEncabezado("Costo") * -1
            vRegMov("Mov_Total") = vRegEncabezado("Costo") * -1
            vRegMov("Mov_Estado") = "GU"
        Else
            vRegMov("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Devolucion
            vRegMov("Suc_Destino") = vRegEncabezado("Suc_Id")
            vRegMov("Bodega_Destino") = _ParamSuc.Param.Bodega_Danado 'bodega de Danado
            vRegMov("Mov_Tipo_Ajuste") = 3
            vRegMov("Mov_Subtotal") = vRegEncabezado("Costo")
            vRegMov("Mov_Total") = vRegEncabezado("Costo")
            vRegMov("Mov_Estado") = "RE"
        End If
        vRegMov("Mov_Fecha") = vRegEncabezado("Fecha")
        vRegMov("Mov_Fecha_Aplicado") = Now()
        ' Dates that do not apply yet get the 1900-01-01 placeholder, while the applied and
        ' received dates are set to the current time.
        vRegMov("Mov_Fecha_Anulado") = CDate("1900-01-01")
        vRegMov("Mov_Fecha_Despachado") = CDate("1900-01-01")
        vRegMov("Mov_Fecha_Impreso") = CDate("1900-01-01")
        vRegMov("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        vRegMov("Mov_Fecha_Recibido") = Now()

        ' Mov_Precio_Total holds the sale subtotal, while the subtotal and total fields hold the
        ' cost.
        vRegMov("Mov_Precio_Total") = vRegEncabezado("Subtotal")
        vRegMov("Mov_Comentario") = "Generado a partir de Devolución"
        vRegMov("Mov_Utilizado") = 0
        vRegMov("Mov_Interbodega") = 1
        vRegMov("Mov_Aplicar_Consignacion") = 0

        vRegMov("Mov_Usuario_Aplica") = vRegEncabezado("Usuario_Id")
        vRegMov("Mov_Usuario_Anula") = 0
        vRegMov("Mov_Usuario_Recibe") = vRegEncabezado("Usuario_Id")

        vTbEncabezadoMov.Rows.Add(vRegMov)

        'Tabla Detalle
        Dim vNumReg As Integer = 0
        ' Detail rows are numbered from 1 in the order of the Detalle table.
        For Each vRegDetalle In _Data.Tables("Detalle").Rows
            vNumReg = vNumReg + 1

            vRegMov = vTbDetalleMov.NewRow
            vRegMov("Emp_Id") = vRegEncabezado("Emp_Id")
            vRegMov("Suc_Id") = vRegEncabezado("Suc_Id")
            ' Every detail line uses the damaged-goods warehouse, even when the header warehouse
            ' differs.
            vRegMov("Bodega_Id") = _ParamSuc.Param.Bodega_Danado 'bodega de Danado
            vRegMov("Mov_Id") = 0
            vRegMov("Detalle_Id") = vNumReg

            vRegMov("Articulo_Id") = vRegDetalle("Articulo_Id")
            vRegMov("Detalle_Fecha") = vRegEncabezado("Fecha")
            vRegMov("Detalle_Bulto") = 0

            ' A header Factura_Id of -1 takes quantities from Cantidad_Dev; any other value takes
            ' them from Cantidad.
            If vRegEncabezado("Factura_Id") = -1 Then
                If pEsSalida Then
                    vArticuloPorBodega.Col.Emp_Id = vRegDetalle("Emp_id")
                    vArticuloPorBodega.Col.Suc_Id = vRegDetalle("Suc_id")
                    vArticuloPorBodega.Col.Bodega_Id = _RegCaja.Bodega_Factura
                    vArticuloPorBodega.Col.Articulo_Id = vRegDetalle("Articulo_id")
                    If vArticuloPorBodega.ListKey Then
                        ' For an outbound line with Cantidad_Dev 3 and Costo_Unitario 10, this
                        ' gives Detalle_Cantidad -3 and Detalle_SubTotal -30.
                        vRegMov("Detalle_Cantidad") = vRegDetalle("Cantidad_Dev") * -1
                        vRegMov("Detalle_Cantidad_Firme") = vRegDetalle("Cantidad_Dev") * -1
                        vRegMov("Detalle_SubTotal") = vRegDetalle("Cantidad_Dev") * vRegDetalle("Costo_Unitario") * -1
                    Else
                        vRegMov("Detalle_Cantidad") = vRegDetalle("Cantidad_Dev") * -1
                        vRegMov("Detalle_Cantidad_Firme") = vRegDetalle("Cantidad_Dev") * -1
                        vRegMov("Detalle_SubTotal") = vRegDetalle("Cantidad_Dev") * vRegDetalle("Costo_Unitario") * -1
                    End If
                Else
                    vRegMov("Detalle_Cantidad") = vRegDetalle("Cantidad_Dev")
                    vRegMov("Detalle_Cantidad_Firme") = vRegDetalle("Cantidad_Dev")
                    vRegMov("Detalle_SubTotal") = vRegDetalle("Cantidad_Dev") * vRegDetalle("Costo_Unitario")
                End If
            Else

                ' Lines tied to an invoice use Cantidad, with the same sign rule: negative for
                ' outbound, positive for inbound.
                If pEsSalida Then
                    vRegMov("Detalle_Cantidad") = vRegDetalle("Cantidad") * -1
                    vRegMov("Detalle_Cantidad_Firme") = vRegDetalle("Cantidad") * -1
                    vRegMov("Detalle_SubTotal") = vRegDetalle("Cantidad") * vRegDetalle("Costo_Unitario") * -1
                Else
                    vRegMov("Detalle_Cantidad") = vRegDetalle("Cantidad")
                    vRegMov("Detalle_Cantidad_Firme") = vRegDetalle("Cantidad")
                    vRegMov("Detalle_SubTotal") = vRegDetalle("Cantidad") * vRegDetalle("Costo_Unitario")
                End If
            End If
            vRegMov("Detalle_Cantidad_Consignacion") = 0
            ' The gross and net unit costs both take the line's Costo_Unitario, and the
            ' previous-cost fields are zeroed.
            vRegMov("Detalle_Costo_Bruto_Unitario") = vRegDetalle("Costo_Unitario")
            vRegMov("Detalle_Costo_Unitario") = vRegDetalle("Costo_Unitario")
            vRegMov("Detalle_Precio_Unitario") = vRegDetalle("Precio_Unitario")

            vRegMov("Detalle_Costo_Unitario_Ant") = 0
            vRegMov("Detalle_Costo_Bruto_Anterior") = 0

            ' Every detail line starts in state RE, whatever the direction of the movement.
            vRegMov("Detalle_Estado") = "RE"
            vRegMov("Detalle_Exceso") = 0

            vTbDetalleMov.Rows.Add(vRegMov)
        Next


        ' The tables are added only after they are filled, and the caller assigns the result to
        ' TMovimiento.Data.
        vDsMov.Tables.Add(vTbEncabezadoMov)
        vDsMov.Tables.Add(vTbDetalleMov)
        Return vDsMov

    End Function

#End Region

End Class
