' Writes an invoice's service lines and bonus lines from the tables held in _Data, hands the
' invoice data to the receivables interface, and reloads one invoice header into _Data. The insert
' functions share the connection from _Transaccion and report failure by setting _MsgError and
' returning False instead of throwing. Consulta_Encabezado is the read side: it looks up the
' header by the five key values in _Cols, replaces the loaded data with the result and calls
' Record_Load.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.MENSAJES
Imports InterfazAPI
Imports NReco
Imports System.IO.Directory
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Security.Cryptography
Imports QRCoder
Partial Public Class TFactura
    Inherits TManagerTable
#Region "Variables"
#End Region

#Region "Itemplates"

    ''' <summary>
    ''' Inserts one Factura_Detalle_Servicio row per row of the Servicios table, copying the key
    ''' columns and the amount, tax and total of each service.
    ''' </summary>
    Protected Function Insertar_Servicios_Factura() As Boolean
        Dim row As DataRow
        Try
            ' A DataSet with no Servicios table counts as success, so invoices without services
            ' pass through with True.
            If _Data.Tables.Contains("Servicios") Then
                Dim l_contador_Servicios As Integer = 0
                ' A single TInsert is reused for every row, so Clear must run at the top of each
                ' pass to drop the previous row's table and column values before new ones are
                ' added.
                Dim tsql As New TInsert(_Transaccion.Conexion)
                For Each row In _Data.Tables("Servicios").Rows
                    tsql.Clear()
                    l_contador_Servicios = l_contador_Servicios + 1
                    tsql.Table = "Factura_Detalle_Servicio"
                    tsql.Into("Emp_id", New TValue(row("Emp_id")))
                    tsql.Into("TipoDoc_id", New TValue(row("TipoDoc_id")))
                    tsql.Into("Suc_id", New TValue(row("Suc_id")))
                    tsql.Into("Caja_id", New TValue(row("Caja_id")))
                    tsql.Into("Factura_id", New TValue(row("Factura_id")))
                    tsql.Into("Servicio_id", New TValue(row("Servicio_id")))
                    ' Source and target column names differ here: Monto, Impuesto and Total in the
                    ' DataTable go to Detalle_Monto, Detalle_Impuesto and Detalle_Total.
                    tsql.Into("Detalle_Monto", New TValue(row("Monto")))
                    tsql.Into("Detalle_Impuesto", New TValue(row("Impuesto")))
                    tsql.Into("Detalle_Total", New TValue(row("Total")))
                    ' The loop stops at the first failed insert and the message includes the
                    ' generated SQL; rows inserted before the failure are not removed by this
                    ' function.
                    If Not tsql.Execute Then
                        _MsgError = "Servicios " + tsql.MSG_Error + " " + tsql.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            ' Exceptions, such as a missing column in a Servicios row, are turned into a False
            ' result with the message prefixed by "Servicio".
            _MsgError = "Servicio " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one Factura_Detalle_Bono row per row of the Bonificaciones table, recording the
    ''' billed item and quantity with the bonus identifier, bonus item and bonus quantity.
    ''' </summary>
    Protected Function Insertar_Detalle_Bonificacion_Factura() As Boolean
        Dim row As DataRow
        Try
            ' As with services, a missing Bonificaciones table is not an error and the function
            ' returns True.
            If _Data.Tables.Contains("Bonificaciones") Then
                Dim l_contador_Bonificaciones As Integer = 0
                Dim tsql As New TInsert(_Transaccion.Conexion)
                For Each row In _Data.Tables("Bonificaciones").Rows
                    tsql.Clear()
                    l_contador_Bonificaciones = l_contador_Bonificaciones + 1
                    tsql.Table = "Factura_Detalle_Bono"
                    tsql.Into("Emp_Id", New TValue(row("Emp_Id")))
                    tsql.Into("TipoDoc_id", New TValue(row("TipoDoc_id")))
                    tsql.Into("Suc_Id", New TValue(row("Suc_Id")))
                    tsql.Into("Caja_Id", New TValue(row("Caja_Id")))
                    tsql.Into("Factura_Id", New TValue(row("Factura_Id")))
                    ' Detalle_Id comes from the local counter, not from the source row: with three
                    ' bonus rows the ids written are 1, 2 and 3 in row order, and each call starts
                    ' again at 1.
                    tsql.Into("Detalle_Id", New TValue(l_contador_Bonificaciones))
                    tsql.Into("Articulo_Id", New TValue(row("Articulo_Id")))
                    tsql.Into("Detalle_Cant_Facturado", New TValue(row("Detalle_Cant_Facturado")))
                    tsql.Into("Bonificacion_Id", New TValue(row("Bonificacion_Id")))
                    tsql.Into("Articulo_Bono", New TValue(row("Articulo_Bono")))
                    tsql.Into("Detalle_Cant_Bono", New TValue(row("Detalle_Cant_Bono")))
                    ' On the first failed insert the loop ends, _MsgError gets the builder's error
                    ' plus its SQL, and the remaining bonus rows are not attempted.
                    If Not tsql.Execute Then
                        _MsgError = "Bonificaciones " + tsql.MSG_Error + " " + tsql.SQL
                        Return False
                    End If
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Bonificaciones " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Passes the invoice to the receivables interface by giving TInterface_CXC a copy of _Data and
    ''' calling Paso_Facturas_A_CXC.
    ''' </summary>
    Protected Function Insertar_Factura_CXC_Factura() As Boolean
        Try
            Dim cxc As New TInterface_CXC
            ' DataSet.Copy duplicates both structure and rows, so changes made to cxc.Data do not
            ' reach this object's _Data.
            cxc.Data = _Data.Copy
            cxc.Paso_Facturas_A_CXC()
            ' True here only means Paso_Facturas_A_CXC finished without throwing; its own result
            ' is not inspected.
            Return True
        Catch ex As Exception
            _MsgError = "Facturas en CXC " + ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one invoice header from the table named in pTabla, filtered by the five key values in
    ''' _Cols, and on success makes it the content of _Data before calling Record_Load.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String) As Boolean
        Try
            Dim tsql As New TQuery(_Transaccion.Conexion)
            'Campos para mostrar en los controles
            tsql.Selected(New TField("A", "Emp_Id"))
            tsql.Selected(New TField("A", "TipoDoc_id"))
            tsql.Selected(New TField("A", "Suc_Id"))
            tsql.Selected(New TField("A", "Caja_Id"))
            tsql.Selected(New TField("A", "Factura_Id"))
            tsql.Selected(New TField("A", "Tipo_Id"))
            tsql.Selected(New TField("A", "SubDoc_id"))
            tsql.Selected(New TField("A", "Bodega_Id"))
            tsql.Selected(New TField("A", "Cliente_Id"))
            tsql.Selected(New TField("A", "Factura_Cliente"))
            tsql.Selected(New TField("A", "Factura_Cliente_Telefono"))
            tsql.Selected(New TField("A", "Factura_Cliente_Direccion"))
            tsql.Selected(New TField("A", "Factura_Cliente_Cedula"))
            tsql.Selected(New TField("A", "Factura_Cliente_Plazo"))
            tsql.Selected(New TField("A", "Factura_Cliente_Precio"))
            tsql.Selected(New TField("A", "Factura_Cliente_DUI"))
            tsql.Selected(New TField("A", "Afiliado_Id"))
            tsql.Selected(New TField("A", "Factura_Afiliado"))
            tsql.Selected(New TField("A", "Factura_Afiliado_CodigoInterno"))
            tsql.Selected(New TField("A", "Factura_Afiliado_Parentesco"))
            tsql.Selected(New TField("A", "Operacion_id"))
            tsql.Selected(New TField("A", "Cierre_id"))
            tsql.Selected(New TField("A", "Usuario_Id"))
            tsql.Selected(New TField("A", "Factura_Usuario"))
            tsql.Selected(New TField("A", "Vendedor_Id"))
            tsql.Selected(New TField("A", "Factura_Vendedor"))
            tsql.Selected(New TField("A", "Factura_Fecha"))
            tsql.Selected(New TField("A", "Factura_Articulos"))
            tsql.Selected(New TField("A", "Factura_Puntos"))
            tsql.Selected(New TField("A", "Factura_Costo"))
            tsql.Selected(New TField("A", "Factura_Exento"))
            tsql.Selected(New TField("A", "Factura_Exento_Bruto"))
            tsql.Selected(New TField("A", "Factura_Gravado"))
            tsql.Selected(New TField("A", "Factura_Gravado_Bruto"))
            tsql.Selected(New TField("A", "Factura_Subtotal"))
            tsql.Selected(New TField("A", "Factura_Descuento"))
            tsql.Selected(New TField("A", "Factura_Descuento_Exento"))
            tsql.Selected(New TField("A", "Factura_Descuento_Gravado"))
            tsql.Selected(New TField("A", "Factura_Impuesto"))
            tsql.Selected(New TField("A", "Factura_Gasto"))
            tsql.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            tsql.Selected(New TField("A", "Factura_Redondeo"))
            tsql.Selected(New TField("A", "Factura_Servicios"))
            tsql.Selected(New TField("A", "Factura_Total"))
            tsql.Selected(New TField("A", "Factura_Saldo"))
            tsql.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            tsql.Selected(New TField("A", "Factura_AcumMonedero"))
            tsql.Selected(New TField("A", "MonederoTarj_id"))
            tsql.Selected(New TField("A", "Factura_OnLine"))
            tsql.Selected(New TField("A", "Factura_FP_Efectivo"))
            tsql.Selected(New TField("A", "Factura_FP_Tarjeta"))
            tsql.Selected(New TField("A", "Factura_FP_Cheque"))
            tsql.Selected(New TField("A", "Factura_FP_Monedero"))
            tsql.Selected(New TField("A", "Factura_FP_NotaCredito"))
            tsql.Selected(New TField("A", "Factura_FP_Cupon"))
            tsql.Selected(New TField("A", "Factura_FP_CoPago"))
            tsql.Selected(New TField("A", "Factura_FP_Puntos"))
            tsql.Selected(New TField("A", "PreFactura_id"))
            tsql.Selected(New TField("A", "CF_Tarjeta_Id"))
            tsql.Selected(New TField("A", "Factura_Origen"))
            tsql.Selected(New TField("A", "Factura_Nota_Pie"))
            tsql.Selected(New TField("A", "Factura_Nota_Encabezado"))
            tsql.Selected(New TField("A", "Factura_Cambio_Efectivo"))
            tsql.Selected(New TField("A", "Factura_Unidad_Simbolo"))
            tsql.Selected(New TField("A", "Factura_Clase"))
            tsql.Selected(New TField("A", "Factura_Numero"))
            tsql.Selected(New TField("A", "Serie_id"))
            tsql.Selected(New TField("A", "Resolucion_id"))
            tsql.Selected(New TField("A", "Resolucion_Fecha"))
            tsql.Selected(New TField("A", "Resolucion_Doc_Inicio"))
            tsql.Selected(New TField("A", "Resolucion_Doc_Final"))
            tsql.Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
            tsql.Selected(New TField("A", "Identificacion_Id"))
            tsql.Selected(New TField("A", "Identificacion_Nombre"))
            tsql.Selected(New TField("A", "Identificacion_Direccion"))
            tsql.Selected(New TField("A", "Factura_Estado"))
            tsql.Selected(New TField("A", "Factura_Numero_CAI"))
            tsql.Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
            tsql.Selected(New TField("A", "Marca_Comercial_Id"))
            tsql.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            tsql.Selected(New TField("A", "Factura_Exonera_Nombre"))
            tsql.Selected(New TField("A", "Factura_Exonera_Registro_Doc"))
            tsql.Selected(New TField("A", "Factura_Exonera_Tipo"))
            tsql.Selected(New TField("A", "Factura_Exonera_Fecha"))
            tsql.Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            tsql.Selected(New TField("A", "Guid"))
            tsql.Selected(New TField("A", "Factura_Clave_Numerica"))
            tsql.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            tsql.Selected(New TField("A", "Factura_Folio_Electronico"))
            tsql.Selected(New TField("A", "Factura_Correo"))
            tsql.Selected(New TField("A", "Factura_Autorizacion_DTE"))
            tsql.Selected(New TField("A", "Factura_Num_Contingencia"))
            tsql.Selected(New TField("A", "Factura_Numero_Acceso"))
            tsql.Selected(New TField("A", "Identificacion_Correo"))
            tsql.Selected(New TField("A", "Formato_id_Identificacion"))
            tsql.Selected(New TField("A", "Factura_Porc_Retencion"))
            tsql.Selected(New TField("A", "Factura_Monto_Retencion"))
            tsql.Selected(New TField("A", "Factura_Porc_Percepcion"))
            tsql.Selected(New TField("A", "Factura_Monto_Percepcion"))
            tsql.Selected(New TField("A", "Nivel1_Id"))
            tsql.Selected(New TField("A", "Nivel2_Id"))
            tsql.Selected(New TField("A", "Identificacion_Correo_CC"))
            tsql.Selected(New TField("A", "Actividad_Economica"))
            tsql.Selected(New TField("A", "Cliente_Registro"))
            tsql.Selected(New TField("A", "Cliente_Telefono"))
            ' The table name comes from the caller, so any table passed in must have every column
            ' selected above under alias A or the query will fail to open.
            tsql.From(New TFrom(pTabla, "A", True))
            ' All five conditions are equalities on Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and
            ' Factura_Id, so _Cols must hold the full key of the wanted invoice before this is
            ' called.
            tsql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            tsql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            tsql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            tsql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            tsql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' Open returning False means the query itself failed, which is handled separately from
            ' a query that ran but matched nothing.
            If tsql.Open Then
                If tsql.RowCount > 0 Then
                    _Eof = False
                    ' Clear runs before the result table is added and Record_Load after it, so
                    ' Record_Load works on the header just read.
                    Clear()
                    _Data.Tables.Add(tsql.Data)
                    Call Record_Load()
                    Return True
                Else
                    ' With no matching row _Eof is set and False is returned, and _Data is left as
                    ' it was because Clear is only reached when a row exists.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' Query failures are logged through Metodos.Save_Msg with the method name as the
                ' source, and the same text is kept in _MsgError for the caller.
                Metodos.Save_Msg(Me, tsql.MSG_Error, "Consulta_Encabezado")
                _MsgError = tsql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Unexpected exceptions are logged with the exception's own Source rather than the
            ' method name, then reported through _MsgError and a False result.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

End Class
' Fin Clase
' Fin Espacio de Nombre
