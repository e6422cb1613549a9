' Loads one stored document for TDevolucion from a table named by the caller: Consulta_Encabezado
' reads its header row and Consulta_Detalle reads its line items. Both build a TQuery on the
' transaction's connection, alias the table as A, and filter on the same five key values held in
' _Cols (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id). For that reason _Cols and _Transaccion
' must be set before either is called. The header result is added to _Data and then unpacked by
' Record_Load_Factura, while the detail result becomes a new DataSet on _RegFactura.Detalle. Both
' signal failure by returning False, with the reason in _MsgError and logged through
' Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.MENSAJES

Partial Public Class TDevolucion
    Inherits TManagerTable

#Region "Instance de Parametros TFactura"

#End Region

#Region "Funciones y Procedimientos Privados"

    ''' <summary>
    ''' Reads the header matching the current key from pTabla. Because the table name is a
    ''' parameter, any table with these columns can be read the same way. Returns True only when the
    ''' query opens and at least one row comes back.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String) As Boolean
        Try
            'estructura de la tabla
            Dim [Structure] As New TQuery(_Transaccion.Conexion)
            'definiendo columnas a consultar
            [Structure].Selected(New TField("A", "Emp_Id"))
            ' The first five selected columns are the key the filter matches on, so the loaded row
            ' carries its own key back with it.
            [Structure].Selected(New TField("A", "TipoDoc_id"))
            [Structure].Selected(New TField("A", "Suc_Id"))
            [Structure].Selected(New TField("A", "Caja_Id"))

            [Structure].Selected(New TField("A", "Factura_Id", "Factura_Id"))

            [Structure].Selected(New TField("A", "Tipo_Id"))
            [Structure].Selected(New TField("A", "SubDoc_id"))
            [Structure].Selected(New TField("A", "Bodega_Id"))
            [Structure].Selected(New TField("A", "Cliente_Id"))
            [Structure].Selected(New TField("A", "Factura_Cliente"))

            [Structure].Selected(New TField("A", "Afiliado_Id"))

            [Structure].Selected(New TField("A", "Operacion_id"))
            [Structure].Selected(New TField("A", "Cierre_id"))

            [Structure].Selected(New TField("A", "Usuario_Id"))
            [Structure].Selected(New TField("A", "Factura_Usuario"))
            [Structure].Selected(New TField("A", "Vendedor_Id"))
            [Structure].Selected(New TField("A", "Factura_Vendedor"))

            [Structure].Selected(New TField("A", "Factura_Fecha"))
            [Structure].Selected(New TField("A", "Factura_Articulos"))
            [Structure].Selected(New TField("A", "Factura_Puntos"))
            [Structure].Selected(New TField("A", "Factura_Costo"))

            [Structure].Selected(New TField("A", "Factura_Exento"))
            [Structure].Selected(New TField("A", "Factura_Exento_Bruto"))
            [Structure].Selected(New TField("A", "Factura_Gravado"))
            [Structure].Selected(New TField("A", "Factura_Gravado_Bruto"))

            [Structure].Selected(New TField("A", "Factura_Subtotal"))
            [Structure].Selected(New TField("A", "Factura_Descuento"))
            [Structure].Selected(New TField("A", "Factura_Descuento_Exento"))
            [Structure].Selected(New TField("A", "Factura_Descuento_Gravado"))
            [Structure].Selected(New TField("A", "Factura_Impuesto"))
            [Structure].Selected(New TField("A", "Factura_Servicios"))
            [Structure].Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            [Structure].Selected(New TField("A", "Factura_Redondeo"))
            [Structure].Selected(New TField("A", "Factura_Total"))
            [Structure].Selected(New TField("A", "Factura_Saldo"))
            [Structure].Selected(New TField("A", "Factura_Porc_Desc_Global"))

            [Structure].Selected(New TField("A", "Factura_AcumMonedero"))
            [Structure].Selected(New TField("A", "MonederoTarj_id"))

            [Structure].Selected(New TField("A", "Factura_OnLine"))
            [Structure].Selected(New TField("A", "Factura_FP_Efectivo"))
            [Structure].Selected(New TField("A", "Factura_FP_Tarjeta"))
            [Structure].Selected(New TField("A", "Factura_FP_Cheque"))
            [Structure].Selected(New TField("A", "Factura_FP_Monedero"))
            [Structure].Selected(New TField("A", "Factura_FP_NotaCredito"))
            [Structure].Selected(New TField("A", "Factura_FP_Cupon"))

            [Structure].Selected(New TField("A", "CF_Tarjeta_Id"))

            [Structure].Selected(New TField("A", "Factura_Redondeo"))
            [Structure].Selected(New TField("A", "Factura_Nota_Encabezado"))
            [Structure].Selected(New TField("A", "Factura_Nota_Pie"))

            [Structure].Selected(New TField("A", "Factura_Devolucion_Efectivo"))

            [Structure].Selected(New TField("A", "Factura_Unidad_Simbolo"))


            [Structure].Selected(New TField("A", "Factura_Numero"))
            [Structure].Selected(New TField("A", "Serie_id"))
            [Structure].Selected(New TField("A", "Resolucion_id"))
            [Structure].Selected(New TField("A", "Resolucion_Fecha"))
            [Structure].Selected(New TField("A", "Resolucion_Doc_Inicio"))
            [Structure].Selected(New TField("A", "Resolucion_Doc_Final"))
            [Structure].Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            [Structure].Selected(New TField("A", "Identificacion_Id"))
            [Structure].Selected(New TField("A", "Identificacion_Nombre"))
            [Structure].Selected(New TField("A", "Identificacion_Direccion"))
            [Structure].Selected(New TField("A", "Factura_Numero_CAI"))
            [Structure].Selected(New TField("A", "Marca_Comercial_Id"))
            [Structure].Selected(New TField("A", "Factura_Clave_Numerica"))
            [Structure].Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            [Structure].Selected(New TField("A", "Factura_Folio_Electronico"))

            [Structure].Selected(New TField("A", "Factura_Correo"))

            [Structure].Selected(New TField("A", "Factura_Exonera_Tipo"))
            [Structure].Selected(New TField("A", "Factura_Exonera_NumDoc"))
            [Structure].Selected(New TField("A", "Factura_Exonera_Nombre"))
            [Structure].Selected(New TField("A", "Factura_Exonera_Fecha"))
            [Structure].Selected(New TField("A", "Factura_Exonera_Porcentaje"))

            [Structure].Selected(New TField("A", "Factura_Num_Contingencia"))

            [Structure].Selected(New TField("A", "Factura_Numero_Acceso"))

            [Structure].Selected(New TField("A", "Factura_Autorizacion_DTE"))
            [Structure].Selected(New TField("A", "Identificacion_Correo"))

            [Structure].Selected(New TField("A", "Formato_id_Identificacion"))

            [Structure].Selected(New TField("A", "Factura_Porc_Retencion"))
            [Structure].Selected(New TField("A", "Factura_Monto_Retencion"))
            [Structure].Selected(New TField("A", "Factura_Porc_Percepcion"))
            [Structure].Selected(New TField("A", "Factura_Monto_Percepcion"))

            'tabla principal
            [Structure].From(New TFrom(pTabla, "A", True))
            'condiciones
            [Structure].Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' These conditions use the same key fields and the same _Cols values as
            ' Consulta_Detalle. If _Cols is unchanged between the two calls, the header and its
            ' lines come from the same document.
            [Structure].Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            [Structure].Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            [Structure].Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            [Structure].Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' A False from Open means the query itself failed. An empty result is a different case
            ' and is handled in the inner branch.
            If [Structure].Open() Then
                If [Structure].RowCount > 0 Then
                    ' _Eof is False only when a row was found. On a query error or an exception
                    ' _Eof is left as it was, so callers should rely on the return value and
                    ' _MsgError as well.
                    _Eof = False
                    ' Clear is called before the new table is added. Otherwise the reset would
                    ' wipe the header that was just fetched.
                    Me.Clear()
                    _Data.Tables.Add([Structure].Data)
                    ' Record_Load_Factura runs only after the query table is in _Data, so it works
                    ' on the row just read.
                    Record_Load_Factura()
                    Return True
                Else
                    ' When no row matches, _Eof is set and _MsgError gets a fixed text. Nothing is
                    ' logged through Save_Msg here, unlike the failure branches.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' The query's own error text is both logged, tagged with this method's name, and
                ' kept in _MsgError for the caller.
                Metodos.Save_Msg(Me, [Structure].MSG_Error, "Consulta_Encabezado")
                _MsgError = [Structure].MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Exceptions are not rethrown. They are logged with the exception's Source and turned
            ' into a False return, so callers must check the result.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads every line item of the current key from pTabla. Unlike the header read, it does not
    ''' check RowCount, so a document with no lines still returns True with an empty table. It
    ''' neither calls Clear nor changes _Eof, so it does not disturb the header already loaded.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String) As Boolean
        Try
            Dim Table As New TQuery(_Transaccion.Conexion)
            Table.Selected(New TField("A", "Emp_Id"))
            Table.Selected(New TField("A", "TipoDoc_id"))

            Table.Selected(New TField("A", "Suc_Id"))
            Table.Selected(New TField("A", "Caja_Id"))
            Table.Selected(New TField("A", "Factura_Id"))
            Table.Selected(New TField("A", "Detalle_Id"))

            Table.Selected(New TField("A", "Articulo_Id"))
            ' The stored Detalle_Articulo_Nombre column is selected with Articulo_Nombre as its
            ' second name. Code that reads the detail table should use that second name.
            Table.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))

            Table.Selected(New TField("A", "Bodega_Id"))
            Table.Selected(New TField("A", "Detalle_Fecha"))
            Table.Selected(New TField("A", "Detalle_Cantidad"))
            Table.Selected(New TField("A", "Detalle_Saldo"))

            Table.Selected(New TField("A", "Detalle_Costo_Unitario"))
            Table.Selected(New TField("A", "Detalle_Precio_Unitario"))

            Table.Selected(New TField("A", "Detalle_Descuento_Monto"))
            Table.Selected(New TField("A", "Detalle_Descuento_Porc"))
            Table.Selected(New TField("A", "Detalle_Gasto_Monto"))
            Table.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            Table.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            Table.Selected(New TField("A", "Detalle_Puntaje"))
            Table.Selected(New TField("A", "Detalle_Total"))

            Table.Selected(New TField("A", "Detalle_AcumMonedero"))
            Table.Selected(New TField("A", "Detalle_PorcMonedero"))

            Table.Selected(New TField("A", "Detalle_Regalo"))

            Table.Selected(New TField("A", "Detalle_Unidad_Simbolo"))
            Table.Selected(New TField("A", "Detalle_Peso_Total"))

            'tabla principal
            Table.From(New TFrom(pTabla, "A", True))
            'condiciones
            Table.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' This is the same five-part key filter as the header query. All five must match, so
            ' the lines of another branch, till or document type are not mixed in.
            Table.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            Table.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Table.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Table.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' Open is the only success check. Any successful open, even with zero rows, replaces
            ' the detail set.
            If Table.Open() Then

                ' A new DataSet is built on each successful call, so lines from an earlier read
                ' are replaced rather than appended to. When Open fails, the previous Detalle is
                ' left untouched.
                _RegFactura.Detalle = New DataSet
                _RegFactura.Detalle.Tables.Add(Table.Data)
                Return True
            Else
                ' Failure is logged with the query's error text, and the same text is copied to
                ' _MsgError for the caller.
                Metodos.Save_Msg(Me, Table.MSG_Error, "Consultar_Detalle")
                _MsgError = Table.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' As in the header read, any exception is logged and turned into a False return, and
            ' _RegFactura.Detalle keeps whatever it held before the call.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
