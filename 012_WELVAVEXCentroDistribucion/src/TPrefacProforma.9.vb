' Reads the detail rows of one prefactura or proforma, identified by the company, branch and
' document key held in _Cols. It also loads the company's currency parameters and exchange
' differential, sums the service totals and records a web-order status entry. Each detail reader
' builds a TQuery on the connection of _Transaccion and picks a PV_ table whose name embeds the
' document type. It returns the opened DataTable renamed for its contents, or Nothing with
' _MsgError set. The Boolean methods report failure the same way through _MsgError, so callers
' must test the return value before using any result.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros

Partial Public Class TPrefacProforma
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the promotion rows of the current document (article, promotion type, id, name and
    ''' price) under short aliases.
    ''' </summary>
    Protected Function Determinar_Promociones() As DataTable

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "Articulo_Id"))
            vQuery.Selected(New TField("A", "Promocion_Tipo", "Tipo"))
            vQuery.Selected(New TField("A", "Promocion_Id"))
            vQuery.Selected(New TField("A", "Promocion_Nombre", "Nombre"))
            vQuery.Selected(New TField("A", "Promocion_Precio", "Precio"))
            ' The table name is built from the text of _Cols.Tipo, so for the Prefactura type the
            ' query reads PV_Prefactura_Detalle_Promocion.
            vQuery.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Promocion", "A", True))

            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' The key sits in _Cols.Prefactura_Id for both document types; only the filtered
            ' column changes, Prefactura_Id or Proforma_Id.
            If _Cols.Tipo = tipoFactura.Prefactura Then
                vQuery.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                vQuery.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            ' Open fills Data on success. On failure the query's own error text is kept in
            ' _MsgError and Nothing is returned, so callers must check for Nothing.
            If vQuery.Open Then
                ' Names the table so callers can tell the returned sets apart by name.
                vQuery.Data.TableName = "Promociones"
                Return vQuery.Data
            Else
                _MsgError = vQuery.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            ' An exception ends the same way as a failed query: message stored, Nothing returned.
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns article-linked expense lines with quantity, unit price, tax percent and amount, and
    ''' total, aliased without the Detalle_ prefix.
    ''' </summary>
    Protected Function Determinar_Articulo_Gasto() As DataTable
        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "Articulo_Id"))
            vQuery.Selected(New TField("A", "Gasto_Id"))
            vQuery.Selected(New TField("A", "Detalle_Cantidad", "Cantidad"))
            vQuery.Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
            vQuery.Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
            vQuery.Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
            vQuery.Selected(New TField("A", "Detalle_Total", "Total"))
            ' Uses the same type-based table naming and key filter as Determinar_Promociones.
            vQuery.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Gasto_Articulo", "A", True))

            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            If _Cols.Tipo = tipoFactura.Prefactura Then
                vQuery.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            Else
                vQuery.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))
            End If

            If vQuery.Open Then
                vQuery.Data.TableName = "Articulo_Gasto"
                Return vQuery.Data
            Else
                _MsgError = vQuery.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the service lines with amount, tax and total under their stored column names.
    ''' </summary>
    Protected Function Determinar_Servicios() As DataTable

        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "Servicio_Id"))
            vQuery.Selected(New TField("A", "Detalle_Monto"))
            vQuery.Selected(New TField("A", "Detalle_Impuesto"))
            vQuery.Selected(New TField("A", "Detalle_Total"))
            vQuery.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Servicio", "A", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Unlike the promotion and expense readers, this filter uses the Prefactura_Id column
            ' whatever the type.
            vQuery.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))

            If vQuery.Open Then
                vQuery.Data.TableName = "Servicio"
                Return vQuery.Data
            Else
                _MsgError = vQuery.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Returns per-service tax rows: tax id, amount, applied percent, original percent and
    ''' exoneration percent.
    ''' </summary>
    Protected Function Determinar_Servicio_Impuesto() As DataTable
        Try

            Dim vQuery As New TQuery(_Transaccion.Conexion)

            vQuery.Selected(New TField("A", "Servicio_Id"))
            vQuery.Selected(New TField("A", "Impuesto_ID"))
            vQuery.Selected(New TField("A", "Impuesto_Monto"))
            vQuery.Selected(New TField("A", "Impuesto_Porc"))
            vQuery.Selected(New TField("A", "Impuesto_Porc_Original"))
            vQuery.Selected(New TField("A", "Impuesto_Porc_Exoneracion"))
            vQuery.From(New TFrom("PV_" + _Cols.Tipo.ToString + "_Detalle_Servicio_Impuesto", "A", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vQuery.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))

            If vQuery.Open Then
                vQuery.Data.TableName = "Servicio_Impuesto"
                Return vQuery.Data
            Else
                _MsgError = vQuery.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Company parameters are loaded first because the dollar currency read from them is needed for
    ''' the exchange lookup; both results are kept in fields.
    ''' </summary>
    Private Function Cargar_Moneda() As Boolean
        Try
            Dim _ParamEmp As New TParametrosEmpresa(_Transaccion.Conexion)
            If _ParamEmp.Load(_Cols.Emp_Id) Then
                _ParamEmpresa = _ParamEmp.Param
            Else
                ' A failed load reports this fixed text rather than the loader's own error.
                _MsgError = "No hay datos"
                Return False
            End If

            _Moneda_Tipo_Cambio = New TMonedaCambio(_Transaccion.Conexion)
            ' Asks for the company's differential at the current moment against the dollar
            ' currency; only a negative result counts as failure, so zero passes.
            If _Moneda_Tipo_Cambio.Devuelve_Diferencial(_Cols.Emp_Id, Now, _ParamEmpresa.Moneda_Dolar) < 0 Then
                _MsgError = _Moneda_Tipo_Cambio.MSG_Error
                Return False
            End If
            Return True

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores the summed service total of the prefactura in _Cols.Servicios and returns whether
    ''' that worked.
    ''' </summary>
    Protected Function Determina_Total_Servicios() As Boolean
        Try

            ' Reset first so that any failure leaves zero instead of a previous total.
            _Cols.Servicios = 0.0

            Dim vSql As New TQuery(_Transaccion.Conexion)
            ' ISNULL wraps the SUM, so a document with no service lines gives Total 0 rather than
            ' null, and CDbl below does not meet DBNull.
            vSql.Selected(New TIsNull(New TSum(New TField("A", "Detalle_Total")), New TValue(0), "Total"))
            ' Reads the prefactura service table by a fixed name, not the type-based name used by
            ' the readers above.
            vSql.From(New TFrom("PV_Prefactura_detalle_Servicio", "A", True))
            vSql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            vSql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            vSql.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))

            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    _Cols.Servicios = CDbl(vSql.Data.Rows(0).Item("Total"))
                    Return True
                Else
                    ' An empty result sets _Eof as well as the error text.
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' Failures here are also logged through Save_Msg with the method name, which the
                ' readers above do not do.
                Save_Msg(Me, vSql.MSG_Error, "Determina_Total_Servicios")
                _MsgError = vSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts a status log entry for a web order linked to the current prefactura: a header plus
    ''' one first detail, both in state 1.
    ''' </summary>
    Private Function Insertar_Bitacora_Estatus(ByVal pPedidoweb_Id As Integer, ByVal pPedidoSuc_Id As Integer,
                                               ByVal pCantidad_Lineas As Integer, ByVal pProv_Id As Integer, pAgencia_Id As Integer, pUsuario_Id As Integer) As Boolean
        Try
            Dim vEstatus As New TPedidoWebEstatus(_Transaccion.Conexion)
            Dim vDet_Estatus As New TRegPedidoWebEstatusDetalle

            With vEstatus.Col
                .Emp_id = _Cols.Emp_Id
                .Suc_id = _Cols.Suc_Id
                .Prefactura_id = _Cols.Prefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                .Pedidoweb_Suc_id = pPedidoSuc_Id
                .Cliente_Id = _Cols.Cliente_Id
                .Estado_id = 1
                .Fecha = _Cols.Fecha
                .Cantidad_Lineas = pCantidad_Lineas
                ' The header's Fecha takes the document date, while the detail's Fecha below is
                ' stamped with the current time.
                .Fec_Ult_Actualizacion = Now
                .Observacion = _Cols.Observacion
            End With

            With vDet_Estatus

                .Emp_id = _Cols.Emp_Id
                .Suc_id = _Cols.Suc_Id
                .Prefactura_id = _Cols.Prefactura_Id
                .Pedidoweb_id = pPedidoweb_Id
                .Detalle_id = 1
                .Estado_id = 1
                .Fecha = Now
                ' Detalle_Suc_id, Detalle_Caja_id, Tipo_Documento and Detalle_Documento_id start
                ' at 0; only supplier, agency and user come from the caller.
                .Detalle_Suc_id = 0
                .Detalle_Caja_id = 0
                .Tipo_Documento = 0
                .Detalle_Documento_id = 0
                .Detalle_Prov_id = pProv_Id
                .Detalle_Agencia_id = pAgencia_Id
                .Usuario_id = pUsuario_Id
                .Observacion = _Cols.Observacion
            End With

            ' Insertar receives the detail while the header travels in vEstatus.Col; a False
            ' result passes the status object's error on.
            If vEstatus.Insertar(vDet_Estatus) Then
                Return True
            Else
                _MsgError = vEstatus.MSG_Error
                Return False
            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
