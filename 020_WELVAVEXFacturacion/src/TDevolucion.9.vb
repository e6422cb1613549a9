' Defines part of the TDevolucion return class: two builders for empty in-memory table schemas
' ("Encabezado" for a movement header, "Detalle" for its lines) and two inserts that write through
' the connection held in _Transaccion. Insertar_Cola_Documento writes one queue row from _Cols,
' _Dev_Id and TipoFactura. Insertar_Detalle_Laboratorio copies each row of the "Laboratorio" table
' in _Data into Ticket_Detalle_Laboratorio_Descuento. Both inserts report failure by returning
' False with the reason in _MsgError rather than by throwing. _Transaccion must therefore hold a
' connection before either insert is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.Catalogos

Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports System.Data.SqlDbType
Imports WELVAVEX.CuentasXCobrar

Partial Public Class TDevolucion
    Inherits TManagerTable
#Region "Variables/Colecciones"

#End Region

    ''' <summary>
    ''' Returns a table with only a schema: no rows, no primary key and no constraints, so whoever
    ''' fills it must supply and check every value.
    ''' </summary>
    Private Function GenerarTablaEncabezado() As DataTable
        Dim TablaEncabezado As New DataTable("Encabezado")

        TablaEncabezado.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))

        ' Mov_Id plus the Emp_Id, Suc_Id and Bodega_Id columns above identify a movement, and
        ' GenerarTablaDetalle repeats these four so detail rows can be matched to header rows.
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("SubDoc_id", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))

        ' Destination branch and warehouse sit beside the origin Suc_Id and Bodega_Id, so a row
        ' can describe a transfer between two locations.
        TablaEncabezado.Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))

        TablaEncabezado.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))

        ' All seven dates are DateTime columns, and since AllowDBNull defaults to True, a row can
        ' leave any of them DBNull until that step happens.
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))

        ' Amounts are Double, so they carry binary floating-point rounding rather than exact
        ' decimal values.
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))

        TablaEncabezado.Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))

        TablaEncabezado.Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))

        TablaEncabezado.Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))
        ' The user columns are integer ids for who applied, voided or received the movement, kept
        ' apart from the creator in Usuario_Id.
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
        TablaEncabezado.Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))

        Return TablaEncabezado
    End Function

    ''' <summary>
    ''' Builds the line-item schema, keyed like the header plus Detalle_Id. No DataRelation links
    ''' the two tables, so matching lines to a header is left to the code that uses them.
    ''' </summary>
    Private Function GenerarTablaDetalle() As DataTable
        Dim TablaDetalle As New DataTable("Detalle")

        TablaDetalle.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        TablaDetalle.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        TablaDetalle.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        TablaDetalle.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
        ' Unlike the other id columns, Articulo_Id is text.
        TablaDetalle.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        TablaDetalle.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))
        ' Quantities are Double, so fractional amounts such as 2.5 units fit.
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Rec", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_SubTotal", Type.GetType("System.String")))
        ' Columns for the previous unit cost and previous gross cost, kept next to the current
        ' cost columns.
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", Type.GetType("System.Double")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))
        TablaDetalle.Columns.Add(New DataColumn("Detalle_Exceso", Type.GetType("System.Double")))
        Return TablaDetalle
    End Function

    ''' <summary>
    ''' Queues the return document for later processing. Company, branch, register and date come
    ''' from _Cols and the number is _Dev_Id; only warehouse, classification and subdocument vary per call. Returns
    ''' False and sets _MsgError when the insert fails or throws.
    ''' </summary>
    Private Function Insertar_Cola_Documento(ByVal pClasificacion As String, ByVal pBodega_Id As Integer, ByVal pSubDoc_Id As Integer) As Boolean
        ' The command is built inside the Try, so a missing connection on _Transaccion also ends
        ' in False instead of an exception.
        Try

            Dim Cmd As New TInsert(_Transaccion.Conexion)

            Cmd.Table = "Fas_Cola_Documento"
            Cmd.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            Cmd.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Cmd.Into("Bodega_Id", New TValue(pBodega_Id))
            Cmd.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            Cmd.Into("Doc_Clasificacion", New TValue(pClasificacion))
            ' Doc_Tipo comes from TipoFactura rather than from a parameter, so every call in this
            ' class writes the same type.
            Cmd.Into("Doc_Tipo", New TValue(TipoFactura))
            Cmd.Into("Doc_Id", New TValue(_Dev_Id))
            Cmd.Into("Subdoc_Id", New TValue(pSubDoc_Id))
            ' Each queued row starts with Doc_Enviado set to False.
            Cmd.Into("Doc_Enviado", New TValue(False))
            Cmd.Into("Doc_Fecha", New TValue(_Cols.Fecha))

            ' A False result from Execute and a thrown exception take the same path: the message
            ' is logged under "Insert" with Save_Msg and copied to _MsgError.
            If Not Cmd.Execute() Then
                MENSAJES.Metodos.Save_Msg(Me, Cmd.MSG_Error, "Insert")
                _MsgError = Cmd.MSG_Error
                Return False
            End If


            Return True
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one row per entry in _Data's "Laboratorio" table. A missing table or zero rows
    ''' returns True with nothing written. The first failed insert stops the loop: with three rows
    ''' where the second fails, the first is already written, the third is never tried, and False is
    ''' returned.
    ''' </summary>
    Protected Function Insertar_Detalle_Laboratorio() As Boolean
        Try
            ' One TInsert is reused for every row, and Clear runs at the start of each pass before
            ' the table and values are set again.
            Dim Cmd As New TInsert(_Transaccion.Conexion)
            If (_Data.Tables.Contains("Laboratorio")) Then
                If (_Data.Tables("Laboratorio").Rows.Count > 0) Then
                    For Each lab As DataRow In _Data.Tables("Laboratorio").Rows
                        Cmd.Clear()
                        Cmd.Table = "Ticket_Detalle_Laboratorio_Descuento"
                        Cmd.Into("Emp_Id", New TValue(lab.Item("Emp_Id")))
                        Cmd.Into("TipoDoc_id", New TValue(lab.Item("TipoDoc_id")))
                        Cmd.Into("Suc_Id", New TValue(lab.Item("Suc_Id")))
                        Cmd.Into("Caja_Id", New TValue(lab.Item("Caja_Id")))
                        Cmd.Into("Factura_Id", New TValue(lab.Item("Factura_Id")))
                        ' The source column Laboratorio_Id is stored as
                        ' Laboratorio_Descuento_Venta_Id, and Monto is stored as
                        ' Laboratorio_Monto.
                        Cmd.Into("Laboratorio_Descuento_Venta_Id", New TValue(lab.Item("Laboratorio_Id")))
                        Cmd.Into("Laboratorio_Monto", New TValue(lab.Item("Monto")))
                        Cmd.Into("Cliente_Id", New TValue(lab.Item("Cliente_Id")))



                        ' On failure the message includes the SQL text from Cmd.SQL, and unlike
                        ' Insertar_Cola_Documento, nothing is logged through Save_Msg.
                        If Not Cmd.Execute Then
                            _MsgError = "Laboratorio " & Cmd.MSG_Error & " " & Cmd.SQL
                            Return False
                        End If
                    Next

                End If
            End If

            Return True
        Catch ex As Exception
            ' Exceptions get the same "Laboratorio" prefix, so _MsgError shows which insert
            ' failed.
            _MsgError = "Laboratorio " & ex.Message
            Return False
        End Try

    End Function


End Class
