' Reads invoice header rows from Factura_Encabezado for one key and marks returned serial numbers
' in Ticket_Detalle_Serie. ListKey and List each build a TQuery on the transaction's connection
' and filter on key values held in _Cols. On success they call Clear and add the result table to
' _Data. ListKey then calls Record_Load, while List resets _Cols. The query methods report
' failures through _MsgError and MENSAJES.Metodos.Save_Msg and return False instead of throwing.
' DevolverSeries walks a caller-supplied DataSet and issues one UPDATE per qualifying row,
' stopping at the first failure.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Partial Public Class TFactura
    Inherits TManagerTable

    ''' <summary>
    ''' Returns True only when the query opens and yields at least one row; _Eof is then False and
    ''' Record_Load runs over the table just added. With zero rows it sets _Eof, stores "No hay
    ''' datos" and calls _Cols.Initialize, so the key values used for the lookup are reset and must
    ''' be set again before retrying.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' The query runs on the connection of _Transaccion, the same one the other operations
            ' of this object use.
            Dim [SELECT] As New TQuery(_Transaccion.Conexion)
            [SELECT].Selected(New TField("A", "Emp_Id"))
            [SELECT].Selected(New TField("A", "TipoDoc_id"))
            [SELECT].Selected(New TField("A", "Suc_Id"))
            [SELECT].Selected(New TField("A", "Caja_Id"))
            [SELECT].Selected(New TField("A", "Factura_Id"))
            [SELECT].Selected(New TField("A", "Tipo_Id"))
            [SELECT].Selected(New TField("A", "Bodega_Id"))
            [SELECT].Selected(New TField("A", "Cliente_Id"))
            [SELECT].Selected(New TField("A", "Afiliado_Id"))
            [SELECT].Selected(New TField("A", "Usuario_Id"))
            [SELECT].Selected(New TField("A", "Vendedor_Id"))
            [SELECT].Selected(New TField("A", "Factura_Fecha"))
            [SELECT].Selected(New TField("A", "Factura_Articulos"))
            [SELECT].Selected(New TField("A", "Factura_Cliente"))
            [SELECT].Selected(New TField("A", "Factura_Puntos"))
            [SELECT].Selected(New TField("A", "Factura_Costo"))
            [SELECT].Selected(New TField("A", "Factura_Exento"))
            [SELECT].Selected(New TField("A", "Factura_Exento_Bruto"))
            [SELECT].Selected(New TField("A", "Factura_Gravado"))
            [SELECT].Selected(New TField("A", "Factura_Gravado_Bruto"))
            [SELECT].Selected(New TField("A", "Factura_Subtotal"))
            [SELECT].Selected(New TField("A", "Factura_Descuento"))
            [SELECT].Selected(New TField("A", "Factura_Descuento_Exento"))
            [SELECT].Selected(New TField("A", "Factura_Descuento_Gravado"))
            [SELECT].Selected(New TField("A", "Factura_Impuesto"))
            [SELECT].Selected(New TField("A", "Factura_Gasto"))
            [SELECT].Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            [SELECT].Selected(New TField("A", "Factura_Total"))
            [SELECT].Selected(New TField("A", "PreFactura_id"))
            [SELECT].Selected(New TField("A", "Factura_Redondeo"))
            [SELECT].Selected(New TField("A", "Factura_Nota_Encabezado"))
            [SELECT].Selected(New TField("A", "Factura_Nota_Pie"))
            [SELECT].Selected(New TField("A", "Factura_Cambio_Efectivo"))
            [SELECT].Selected(New TField("A", "Factura_Clase"))
            [SELECT].Selected(New TField("A", "Factura_Numero"))


            [SELECT].Selected(New TField("A", "Serie_id"))

            [SELECT].Selected(New TField("A", "Resolucion_id"))
            [SELECT].Selected(New TField("A", "Resolucion_Fecha"))
            [SELECT].Selected(New TField("A", "Resolucion_Doc_Inicio"))
            [SELECT].Selected(New TField("A", "Resolucion_Doc_Final"))
            [SELECT].Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            [SELECT].Selected(New TField("A", "Identificacion_Id"))
            [SELECT].Selected(New TField("A", "Identificacion_Nombre"))
            [SELECT].Selected(New TField("A", "Identificacion_Direccion"))
            [SELECT].Selected(New TField("A", "Factura_Estado"))
            [SELECT].Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            [SELECT].Selected(New TField("A", "Marca_Comercial_Id"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_NumDoc"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_Nombre"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_Registro_Doc"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_Tipo"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_Fecha"))
            [SELECT].Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            [SELECT].Selected(New TField("A", "Guid"))
            [SELECT].Selected(New TField("A", "Factura_Clave_Numerica"))
            [SELECT].Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            [SELECT].Selected(New TField("A", "Factura_Folio_Electronico"))
            [SELECT].Selected(New TField("A", "Factura_Num_Contingencia"))
            [SELECT].Selected(New TField("A", "Factura_Autorizacion_DTE"))
            [SELECT].Selected(New TField("A", "Identificacion_Correo"))
            [SELECT].Selected(New TField("A", "Factura_Numero_CAI"))
            [SELECT].Selected(New TField("A", "Factura_Numero_Acceso"))
            [SELECT].Selected(New TField("A", "Formato_id_Identificacion"))
            [SELECT].Selected(New TField("A", "Factura_Porc_Retencion"))
            [SELECT].Selected(New TField("A", "Factura_Monto_Retencion"))
            [SELECT].Selected(New TField("A", "Factura_Porc_Percepcion"))
            [SELECT].Selected(New TField("A", "Factura_Monto_Percepcion"))


            [SELECT].Selected(New TField("A", "Nivel1_Id"))
            [SELECT].Selected(New TField("A", "Nivel2_Id"))

            [SELECT].Selected(New TField("A", "Identificacion_Correo_CC"))

            [SELECT].Selected(New TField("A", "Actividad_Economica"))
            [SELECT].From(New TFrom("Factura_Encabezado", "A", True))

            ' Four key parts come from _Cols, but TipoDoc_id is fixed to TTipoDoc.Factura, so only
            ' invoice-type documents match whatever document type _Cols holds.
            [SELECT].Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            [SELECT].Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Factura))
            [SELECT].Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            [SELECT].Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            [SELECT].Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            ' Open returning False means the query itself failed, which is handled apart from an
            ' empty result below.
            If [SELECT].Open Then
                If [SELECT].RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the new table is added to _Data, and Record_Load runs only
                    ' after the add, so it works on this query's result.
                    Clear()
                    _Data.Tables.Add([SELECT].Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                ' On a failed open, the error is logged with "ListKey" as its source, and _Eof and
                ' _Cols are left as they were.
                MENSAJES.Metodos.Save_Msg(Me, [SELECT].MSG_Error, "ListKey")
                _MsgError = [SELECT].MSG_Error
                ListKey = False
            End If
        Catch err As Exception
            ' Any exception is logged with err.Source and turned into a False return; _Eof and
            ' _Cols are not touched on this path.
            MENSAJES.Metodos.Save_Msg(Me, err.Message, err.Source)
            _MsgError = err.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Uses the same key filter as ListKey but a shorter column list ending at PreFactura_id,
    ''' without the resolution, exemption and electronic-document fields. The filter comes only from
    ''' _Cols. Unlike ListKey it returns True whenever the query opens, even with no rows, and it
    ''' loads no record into _Cols.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Lista As New TQuery(_Transaccion.Conexion)
            Lista.Selected(New TField("A", "Emp_Id"))
            Lista.Selected(New TField("A", "TipoDoc_id"))
            Lista.Selected(New TField("A", "Suc_Id"))
            Lista.Selected(New TField("A", "Caja_Id"))
            Lista.Selected(New TField("A", "Factura_Id"))
            Lista.Selected(New TField("A", "Tipo_Id"))
            Lista.Selected(New TField("A", "Bodega_Id"))
            Lista.Selected(New TField("A", "Cliente_Id"))
            Lista.Selected(New TField("A", "Afiliado_Id"))
            Lista.Selected(New TField("A", "Usuario_Id"))
            Lista.Selected(New TField("A", "Vendedor_Id"))
            Lista.Selected(New TField("A", "Factura_Fecha"))
            Lista.Selected(New TField("A", "Factura_Articulos"))
            Lista.Selected(New TField("A", "Factura_Cliente"))
            Lista.Selected(New TField("A", "Factura_Puntos"))
            Lista.Selected(New TField("A", "Factura_Costo"))
            Lista.Selected(New TField("A", "Factura_Exento"))
            Lista.Selected(New TField("A", "Factura_Exento_Bruto"))
            Lista.Selected(New TField("A", "Factura_Gravado"))
            Lista.Selected(New TField("A", "Factura_Gravado_Bruto"))
            Lista.Selected(New TField("A", "Factura_Subtotal"))
            Lista.Selected(New TField("A", "Factura_Descuento"))
            Lista.Selected(New TField("A", "Factura_Impuesto"))
            Lista.Selected(New TField("A", "Factura_Gasto"))
            Lista.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            Lista.Selected(New TField("A", "Factura_Total"))
            Lista.Selected(New TField("A", "PreFactura_id"))


            Lista.From(New TFrom("Factura_Encabezado", "A", True))

            Lista.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Lista.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Factura))
            Lista.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Lista.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Lista.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Lista.Open Then
                ' Emptiness is reported only through _Eof: with RowCount 0, _Eof becomes True and
                ' the method still returns True.
                _Eof = Lista.RowCount <= 0
                Clear()
                _Data.Tables.Add(Lista.Data)
                _MsgError = ""
                ' _Cols is reset after every successful List, so callers read the rows from _Data,
                ' not from the column values.
                _Cols.Initialize()
                Return True
            Else
                ' As in ListKey, a failed open is logged, here with "List" as its source, and _Eof
                ' and _Cols keep their previous values.
                MENSAJES.Metodos.Save_Msg(Me, Lista.MSG_Error, "List")
                _MsgError = Lista.MSG_Error
                Return False
            End If
        Catch err As Exception
            MENSAJES.Metodos.Save_Msg(Me, err.Message, err.Source)
            _MsgError = err.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Expects pSeries.Tables(0) to exist with the columns Serie_ant, Detalle_Devuelto, Emp_Id,
    ''' TipoDoc_id, Suc_Id, Caja_Id, Factura_Id and Articulo_Id. For each qualifying row it sets
    ''' Detalle_Devuelto to True and stamps Detalle_Fecha_Dev on the matching serial rows. Failures
    ''' only set _MsgError and are not passed to Save_Msg.
    ''' </summary>
    Public Function DevolverSeries(pSeries As DataSet) As Boolean
        Try
            Dim Detalle As DataRow
            ' One TUpdate object is reused for all rows; the Clear call inside the loop resets it
            ' each time, so the SET and WHERE parts of one row do not carry over to the next.
            Dim Update As New TUpdate(_Transaccion.Conexion)
            For Each Detalle In pSeries.Tables(0).Rows
                ' A row qualifies only when Serie_ant is not equal to "" and Detalle_Devuelto is
                ' true. For example, ("S1", True) is updated, while ("", True) and ("S1", False)
                ' are skipped. And evaluates both operands, so Detalle_Devuelto is read even when
                ' Serie_ant is empty.
                If Detalle("Serie_ant") <> "" And Detalle("Detalle_Devuelto") Then
                    Update.Clear()
                    Update.Table = "Ticket_Detalle_Serie"
                    Update.SetValue("Detalle_Devuelto", New TValue(True))
                    ' Now is taken separately for each row, so rows updated in one call can get
                    ' slightly different return times.
                    Update.SetValue("Detalle_Fecha_Dev", New TValue(Now))
                    ' The WHERE clause combines the document key with the article and the serial,
                    ' so only that one serial line of that invoice is marked.
                    Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Detalle("Emp_Id")))
                    Update.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Detalle("TipoDoc_id")))
                    Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Detalle("Suc_Id")))
                    Update.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(Detalle("Caja_Id")))
                    Update.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(Detalle("Factura_Id")))
                    Update.Where(New TField("Articulo_Id"), OperadoresFiltros.Igual, New TValue(Detalle("Articulo_Id")))
                    ' The serial is matched on the row's Serie_ant value.
                    Update.Where(New TField("Detalle_Serie"), OperadoresFiltros.Igual, New TValue(Detalle("Serie_ant")))
                    ' Throwing sends control to the Catch block, which ends the loop at the first
                    ' failed row. Rows already updated stay updated because nothing here rolls
                    ' them back.
                    If Not Update.Execute Then Throw New Exception(Update.MSG_Error)
                End If
            Next
            ' Also returned when the table has no rows or no row qualifies, since no update is
            ' attempted in those cases.
            Return True
        Catch err As Exception
            _MsgError = err.Message
            Return False
        End Try
    End Function


End Class
