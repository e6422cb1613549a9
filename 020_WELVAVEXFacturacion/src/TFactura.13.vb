' Part of TFactura, a TManagerTable-derived class; this piece loads one invoice header by its key
' from two header tables at once. ListKey_Union builds two queries with the same column list, one
' over Ticket_Encabezado and one over Factura_Encabezado. It filters both by the key held in _Cols
' and joins them through a TUnion on the shared _Transaccion.Conexion. A non-empty result is moved
' into _Data and loaded with Record_Load. Otherwise _Eof, _MsgError and _Cols record the outcome.
' Callers must fill the key fields of _Cols (Emp_Id, Suc_Id, Caja_Id, Factura_Id) before calling.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Seguridad
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True only when the union opened and gave at least one row, after loading it into the
    ''' current record. Returns False in three cases: no rows, a failed Open, or an exception. In
    ''' each of those cases _MsgError holds the reason, so callers should read it rather than rely
    ''' on the Boolean alone.
    ''' </summary>
    Public Function ListKey_Union() As Boolean
        Try
            ' Q, Q2 and UQ are all built on the same _Transaccion.Conexion, so the two selects and
            ' their union run against the one connection the class already holds.
            Dim Q As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim Q2 As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim UQ As New WELVAVEX.AccesoDatos.TUnion(_Transaccion.Conexion)
            ' This column list is repeated in Q2 with the same names in the same order. Union
            ' queries pair columns by position, so any column added, removed or moved here must be
            ' changed identically in Q2, or the union fails or puts values under the wrong
            ' columns.
            With Q
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "SubDoc_id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Factura_Cliente"))
                .Selected(New TField("A", "Factura_Cliente_Telefono"))
                .Selected(New TField("A", "Factura_Cliente_Direccion"))
                .Selected(New TField("A", "Factura_Cliente_Cedula"))
                .Selected(New TField("A", "Factura_Cliente_Plazo"))
                .Selected(New TField("A", "Factura_Cliente_Precio"))
                .Selected(New TField("A", "Factura_Cliente_DUI"))
                .Selected(New TField("A", "Afiliado_Id"))
                .Selected(New TField("A", "Factura_Afiliado"))
                .Selected(New TField("A", "Factura_Afiliado_CodigoInterno"))
                .Selected(New TField("A", "Factura_Afiliado_Parentesco"))
                .Selected(New TField("A", "Operacion_id"))
                .Selected(New TField("A", "Cierre_id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Factura_Usuario"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "Factura_Vendedor"))
                .Selected(New TField("A", "Factura_Fecha"))
                .Selected(New TField("A", "Factura_Articulos"))
                .Selected(New TField("A", "Factura_Cliente"))
                .Selected(New TField("A", "Factura_Puntos"))
                .Selected(New TField("A", "Factura_Costo"))
                .Selected(New TField("A", "Factura_Exento"))
                .Selected(New TField("A", "Factura_Exento_Bruto"))
                .Selected(New TField("A", "Factura_Gravado"))
                .Selected(New TField("A", "Factura_Gravado_Bruto"))
                .Selected(New TField("A", "Factura_Subtotal"))
                .Selected(New TField("A", "Factura_Descuento"))
                .Selected(New TField("A", "Factura_Descuento_Exento"))
                .Selected(New TField("A", "Factura_Descuento_Gravado"))
                .Selected(New TField("A", "Factura_Impuesto"))
                .Selected(New TField("A", "Factura_Gasto"))
                .Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
                .Selected(New TField("A", "Factura_Total"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "Factura_Redondeo"))
                .Selected(New TField("A", "Factura_Servicios"))
                .Selected(New TField("A", "Factura_Nota_Encabezado"))
                .Selected(New TField("A", "Factura_Nota_Pie"))
                .Selected(New TField("A", "Factura_Cambio_Efectivo"))
                .Selected(New TField("A", "Factura_Saldo"))
                .Selected(New TField("A", "Factura_Porc_Desc_Global"))
                .Selected(New TField("A", "Factura_AcumMonedero"))
                .Selected(New TField("A", "MonederoTarj_id"))
                .Selected(New TField("A", "Factura_OnLine"))
                .Selected(New TField("A", "Factura_FP_Efectivo"))
                .Selected(New TField("A", "Factura_FP_Tarjeta"))
                .Selected(New TField("A", "Factura_FP_Cheque"))
                .Selected(New TField("A", "Factura_FP_Monedero"))
                .Selected(New TField("A", "Factura_FP_CoPago"))
                .Selected(New TField("A", "Factura_FP_NotaCredito"))
                .Selected(New TField("A", "Factura_FP_Cupon"))
                .Selected(New TField("A", "Factura_FP_Puntos"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "CF_Tarjeta_Id"))
                .Selected(New TField("A", "Factura_Origen"))
                .Selected(New TField("A", "Factura_Clase"))
                .Selected(New TField("A", "Factura_Unidad_Simbolo"))
                .Selected(New TField("A", "Factura_Numero"))
                .Selected(New TField("A", "Serie_id"))
                .Selected(New TField("A", "Resolucion_id"))
                .Selected(New TField("A", "Resolucion_Fecha"))
                .Selected(New TField("A", "Resolucion_Doc_Inicio"))
                .Selected(New TField("A", "Resolucion_Doc_Final"))
                .Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
                .Selected(New TField("A", "Identificacion_Id"))
                .Selected(New TField("A", "Identificacion_Nombre"))
                .Selected(New TField("A", "Identificacion_Direccion"))
                .Selected(New TField("A", "Identificacion_Correo"))
                .Selected(New TField("A", "Factura_Estado"))
                .Selected(New TField("A", "Factura_Numero_CAI"))
                .Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
                .Selected(New TField("A", "Marca_Comercial_Id"))
                .Selected(New TField("A", "Factura_Exonera_NumDoc"))
                .Selected(New TField("A", "Factura_Exonera_Nombre"))
                .Selected(New TField("A", "Factura_Exonera_Registro_Doc"))
                .Selected(New TField("A", "Factura_Exonera_Tipo"))
                .Selected(New TField("A", "Factura_Exonera_Fecha"))
                .Selected(New TField("A", "Factura_Exonera_Porcentaje"))
                .Selected(New TField("A", "Guid"))
                .Selected(New TField("A", "Factura_Clave_Numerica"))
                .Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                .Selected(New TField("A", "Factura_Folio_Electronico"))
                .Selected(New TField("A", "Factura_Correo"))
                .Selected(New TField("A", "Factura_Num_Contingencia"))
                .Selected(New TField("A", "Factura_Autorizacion_DTE"))
                .Selected(New TField("A", "Factura_Numero_Acceso"))
                .Selected(New TField("A", "Formato_id_Identificacion"))
                .Selected(New TField("A", "Factura_Porc_Retencion"))
                .Selected(New TField("A", "Factura_Monto_Retencion"))
                .Selected(New TField("A", "Factura_Porc_Percepcion"))
                .Selected(New TField("A", "Factura_Monto_Percepcion"))
                .Selected(New TField("A", "Nivel1_Id"))
                .Selected(New TField("A", "Nivel2_Id"))
                .Selected(New TField("A", "Identificacion_Correo_CC"))
                .Selected(New TField("A", "Actividad_Economica"))
                ' Q reads from Ticket_Encabezado under alias A. Every field above is qualified
                ' with "A", so the alias here and in the field list must stay in step.
                .From(New TFrom("Ticket_Encabezado", "A", True))
                ' Each filter is an equality test on one key column. Emp_Id, Suc_Id, Caja_Id and
                ' Factura_Id come from _Cols, so the key must already be set there. For example,
                ' Emp_Id 1, Suc_Id 2, Caja_Id 3 and Factura_Id 45 select only the header with that
                ' exact combination.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' TipoDoc_id is not taken from _Cols. It is fixed to TTipoDoc.Ticket_Facturacion,
                ' so a row with any other document type is never returned, even if the other four
                ' key values match.
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Ticket_Facturacion))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With
            ' Q2 mirrors Q column for column and filter for filter. The only difference is the
            ' source table, so the two halves of the union describe the same shape of record.
            With Q2
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Tipo_Id"))
                .Selected(New TField("A", "SubDoc_id"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Factura_Cliente"))
                .Selected(New TField("A", "Factura_Cliente_Telefono"))
                .Selected(New TField("A", "Factura_Cliente_Direccion"))
                .Selected(New TField("A", "Factura_Cliente_Cedula"))
                .Selected(New TField("A", "Factura_Cliente_Plazo"))
                .Selected(New TField("A", "Factura_Cliente_Precio"))
                .Selected(New TField("A", "Factura_Cliente_DUI"))
                .Selected(New TField("A", "Afiliado_Id"))
                .Selected(New TField("A", "Factura_Afiliado"))
                .Selected(New TField("A", "Factura_Afiliado_CodigoInterno"))
                .Selected(New TField("A", "Factura_Afiliado_Parentesco"))
                .Selected(New TField("A", "Operacion_id"))
                .Selected(New TField("A", "Cierre_id"))
                .Selected(New TField("A", "Usuario_Id"))
                .Selected(New TField("A", "Factura_Usuario"))
                .Selected(New TField("A", "Vendedor_Id"))
                .Selected(New TField("A", "Factura_Vendedor"))
                .Selected(New TField("A", "Factura_Fecha"))
                .Selected(New TField("A", "Factura_Articulos"))
                .Selected(New TField("A", "Factura_Cliente"))
                .Selected(New TField("A", "Factura_Puntos"))
                .Selected(New TField("A", "Factura_Costo"))
                .Selected(New TField("A", "Factura_Exento"))
                .Selected(New TField("A", "Factura_Exento_Bruto"))
                .Selected(New TField("A", "Factura_Gravado"))
                .Selected(New TField("A", "Factura_Gravado_Bruto"))
                .Selected(New TField("A", "Factura_Subtotal"))
                .Selected(New TField("A", "Factura_Descuento"))
                .Selected(New TField("A", "Factura_Descuento_Exento"))
                .Selected(New TField("A", "Factura_Descuento_Gravado"))
                .Selected(New TField("A", "Factura_Impuesto"))
                .Selected(New TField("A", "Factura_Gasto"))
                .Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
                .Selected(New TField("A", "Factura_Total"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "Factura_Redondeo"))
                .Selected(New TField("A", "Factura_Servicios"))
                .Selected(New TField("A", "Factura_Nota_Encabezado"))
                .Selected(New TField("A", "Factura_Nota_Pie"))
                .Selected(New TField("A", "Factura_Cambio_Efectivo"))
                .Selected(New TField("A", "Factura_Saldo"))
                .Selected(New TField("A", "Factura_Porc_Desc_Global"))
                .Selected(New TField("A", "Factura_AcumMonedero"))
                .Selected(New TField("A", "MonederoTarj_id"))
                .Selected(New TField("A", "Factura_OnLine"))
                .Selected(New TField("A", "Factura_FP_Efectivo"))
                .Selected(New TField("A", "Factura_FP_Tarjeta"))
                .Selected(New TField("A", "Factura_FP_Cheque"))
                .Selected(New TField("A", "Factura_FP_Monedero"))
                .Selected(New TField("A", "Factura_FP_CoPago"))
                .Selected(New TField("A", "Factura_FP_NotaCredito"))
                .Selected(New TField("A", "Factura_FP_Cupon"))
                .Selected(New TField("A", "Factura_FP_Puntos"))
                .Selected(New TField("A", "PreFactura_id"))
                .Selected(New TField("A", "CF_Tarjeta_Id"))
                .Selected(New TField("A", "Factura_Origen"))
                .Selected(New TField("A", "Factura_Clase"))
                .Selected(New TField("A", "Factura_Unidad_Simbolo"))
                .Selected(New TField("A", "Factura_Numero"))
                .Selected(New TField("A", "Serie_id"))
                .Selected(New TField("A", "Resolucion_id"))
                .Selected(New TField("A", "Resolucion_Fecha"))
                .Selected(New TField("A", "Resolucion_Doc_Inicio"))
                .Selected(New TField("A", "Resolucion_Doc_Final"))
                .Selected(New TField("A", "Resolucion_Tipo_Comprobante_FE"))
                .Selected(New TField("A", "Identificacion_Id"))
                .Selected(New TField("A", "Identificacion_Nombre"))
                .Selected(New TField("A", "Identificacion_Direccion"))
                .Selected(New TField("A", "Identificacion_Correo"))
                .Selected(New TField("A", "Factura_Estado"))
                .Selected(New TField("A", "Factura_Numero_CAI"))
                .Selected(New TField("A", "Resolucion_Fec_Vencimiento"))
                .Selected(New TField("A", "Marca_Comercial_Id"))
                .Selected(New TField("A", "Factura_Exonera_NumDoc"))
                .Selected(New TField("A", "Factura_Exonera_Nombre"))
                .Selected(New TField("A", "Factura_Exonera_Registro_Doc"))
                .Selected(New TField("A", "Factura_Exonera_Tipo"))
                .Selected(New TField("A", "Factura_Exonera_Fecha"))
                .Selected(New TField("A", "Factura_Exonera_Porcentaje"))
                .Selected(New TField("A", "Guid"))
                .Selected(New TField("A", "Factura_Clave_Numerica"))
                .Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
                .Selected(New TField("A", "Factura_Folio_Electronico"))
                .Selected(New TField("A", "Factura_Correo"))
                .Selected(New TField("A", "Factura_Num_Contingencia"))
                .Selected(New TField("A", "Factura_Autorizacion_DTE"))
                .Selected(New TField("A", "Factura_Numero_Acceso"))
                .Selected(New TField("A", "Formato_id_Identificacion"))
                .Selected(New TField("A", "Factura_Porc_Retencion"))
                .Selected(New TField("A", "Factura_Monto_Retencion"))
                .Selected(New TField("A", "Factura_Porc_Percepcion"))
                .Selected(New TField("A", "Factura_Monto_Percepcion"))
                .Selected(New TField("A", "Nivel1_Id"))
                .Selected(New TField("A", "Nivel2_Id"))
                .Selected(New TField("A", "Identificacion_Correo_CC"))
                .Selected(New TField("A", "Actividad_Economica"))
                ' Factura_Encabezado replaces Ticket_Encabezado here. Between them the two selects
                ' let one call find the header whichever of the two tables holds it.
                .From(New TFrom("Factura_Encabezado", "A", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' The same fixed TTipoDoc.Ticket_Facturacion value applies to Factura_Encabezado.
                ' A header stored there is matched only when it carries that document type.
                .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Ticket_Facturacion))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            End With
            ' Both selects are added to the union before Open. Open is the only step that reaches
            ' the database, so no query runs while the column lists and filters are being built.
            UQ.AddSql(Q)
            UQ.AddSql(Q2)
            ' A False from Open means the union itself could not be run, as distinct from running
            ' and finding nothing. The else branch handles that case with UQ's own error text.
            If UQ.Open = True Then
                ' RowCount separates "found" from "not found". If the same key exists in both
                ' tables, both rows can reach the result. The method does not choose between them
                ' itself and leaves the loaded record to Record_Load.
                If UQ.RowCount > 0 Then
                    ' _Eof is cleared only on this branch. Code that reads the record after the
                    ' call can test _Eof to know whether this load found data.
                    _Eof = False
                    ' Clear runs before the new table is added and Record_Load runs after it. In
                    ' that order the record loaded comes from the union just opened and not from
                    ' data left over from an earlier call on this instance.
                    Clear()
                    ' The union's result table is placed into _Data. Record_Load, called next,
                    ' works from _Data, which is why this add must come before it.
                    _Data.Tables.Add(UQ.Data)
                    Record_Load()
                    Return True
                Else
                    ' No row matched the key. _Eof is set, _MsgError gets a fixed message, and
                    ' _Cols is initialized. That last step also replaces the key values used in
                    ' the filters above, so they must be set again before a retry.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                ' Open failed. UQ's error text is saved through Save_Msg with this method's name
                ' as the source, and is then copied to _MsgError. _Eof, _Data and _Cols are left
                ' as they were before the call.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, UQ.MSG_Error, "ListKey_Union")
                _MsgError = UQ.MSG_Error
                Return False
            End If
        Catch ex As Exception
            ' Any exception while building or running the union, or while loading the record, ends
            ' here. It is logged with ex.Source instead of the method name. If it is raised after
            ' Clear, for instance inside Tables.Add or Record_Load, the instance may hold a partly
            ' loaded state when False is returned.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
