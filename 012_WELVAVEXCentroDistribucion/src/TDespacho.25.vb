Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' The dispatch calls the façade (part 015, TInventario) makes on TDespacho: the header, the lots
''' of a sub-order and the invoice e-mail. Added to part 012; they join the private steps the other
''' pieces hold (Insertar_Detalle_Lote, Eliminar_Detalle_Lote, Consultar_Despacho_Detalle_Lote,
''' Listar_DetalleLotes_Despachados, Construir_Email).
''' </summary>
Partial Public Class TDespacho
    Inherits TManagerTable

    ''' <summary>
    ''' Loads the header of the sub-order keyed by Col (company, CEDI, branch, order, sub-order) into
    ''' Data as "Encabezado".
    ''' </summary>
    Public Function ListaEncabezado() As Boolean
        Try
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TAsterisco("A"))
            Query.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            Query.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Query.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            If Not Query.Open Then
                Throw New Exception(Query.MSG_Error)
            End If
            If Query.RowCount = 0 Then
                Throw New Exception("El Despacho no fue encontrado")
            End If
            Clear()
            Query.Data.TableName = "Encabezado"
            _Data.Tables.Add(Query.Data)
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "ListaEncabezado")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The lots of every article of a sub-order, with the article data, as "DetalleLotes". The
    ''' company, branch and CEDI come from pParam.
    ''' </summary>
    Public Function ListDetalle_ArticuloLote(ByVal pParam As ParamFilter, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As Boolean
        _Cols.Emp_Id = pParam.Empresa
        _Cols.Suc_Id = pParam.Sucursal
        _Cols.CEDI_Id = pParam.CEDI
        _Cols.Pedido_Id = pPedido_Id
        _Cols.SubPedido_Id = pSubPedido_Id
        Clear()
        Return Listar_DetalleLotes_Despachados()
    End Function

    ''' <summary>
    ''' The lots recorded for a sub-order, as "Consultar_Despacho_Detalle_Lote" (columns Lote,
    ''' Cantidad, Fecha_Vencimiento, ...).
    ''' </summary>
    Public Function Consulta_Lotes_Despacho(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCedi_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As Boolean
        _Cols.Emp_Id = pEmp_Id
        _Cols.Suc_Id = pSuc_Id
        _Cols.CEDI_Id = pCedi_Id
        _Cols.Pedido_Id = pPedido_Id
        _Cols.SubPedido_Id = pSubPedido_Id
        Dim Tabla As DataTable = Consultar_Despacho_Detalle_Lote()
        If Tabla Is Nothing Then
            _MsgError = "No se pudieron consultar los lotes del despacho"
            Return False
        End If
        Clear()
        _Data.Tables.Add(Tabla)
        Return True
    End Function

    ''' <summary>
    ''' Replaces the lots of one article line: Cols_Lote carries the key (company, CEDI, branch,
    ''' order, sub-order, line, article and user), each row of the first table of Data one lot (Lote,
    ''' Cantidad, Fecha_Vencimiento). The earlier lots of the article are removed first, all in one
    ''' transaction.
    ''' </summary>
    Public Function Insertar_Detalle_Lote_Completo() As Boolean
        Try
            _Transaccion.BeginTransaction()
            If Not Eliminar_Detalle_Lote() Then
                Throw New Exception(_MsgError)
            End If
            For Each row As DataRow In _Data.Tables(0).Rows
                _ColsDetalleLote.Numero = row("Lote")
                _ColsDetalleLote.Cantidad = row("Cantidad")
                _ColsDetalleLote.Fecha_Vencimiento = row("Fecha_Vencimiento")
                _ColsDetalleLote.Existente = True
                If Not Insertar_Detalle_Lote() Then
                    Throw New Exception(_MsgError)
                End If
            Next
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Mails each invoice of pDetalle (lines in its Detalle) to the branch's billing manager, with
    ''' the invoice template (EsquemaEmail type 7). Company and branch come from pParam.
    ''' </summary>
    Public Function Enviar_Factura_Email(ByVal pDetalle As TRegArrayFacturas, ByVal pParam As ParamFilter, ByVal pPrefactura_Id As Integer) As Boolean
        Try
            Dim _Empresa As New WELVAVEX.Catalogos.TEmpresa(_Transaccion.Conexion)
            _Empresa.Col.Emp_Id = pParam.Empresa
            _Empresa.ListKey()
            _EmpresaNombre = _Empresa.Col.Nombre

            Dim _Sucursal As New WELVAVEX.Catalogos.TSucursal(_Transaccion.Conexion)
            _Sucursal.Col.Emp_Id = pParam.Empresa
            _Sucursal.Col.Suc_Id = pParam.Sucursal
            _Sucursal.ListKey()
            _SucursalActual = _Sucursal.Col.Nombre
            _SucEmail = _Sucursal.Col.Email

            For Each Factura As TRegFactura In pDetalle.Lista
                Dim _Cliente As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
                _Cliente.Col.Emp_Id = pParam.Empresa
                _Cliente.Col.Cliente_Id = Factura.Cliente_Id
                _Cliente.ListKey()
                _ClienteActual = Factura.Cliente
                _ClienteTelefono = Factura.Cliente_Telefono
                _ClienteDireccion = Factura.Cliente_Direccion
                _ClienteEmail = _Cliente.Col.Email

                _CBTotal = Factura.Subtotal
                _DescTotal = Factura.Descuento
                _GastoTotal = Factura.Gasto
                _ImpuestoTotal = Factura.Impuesto
                _CNTotal = Factura.Total
                _DocumentoActual = Factura.Factura_Id
                _TituloHtml = "Factura " & Factura.Factura_Id & " de la prefactura " & pPrefactura_Id

                _DtDetalle = ConstruirTablaDetalle()
                If Factura.Detalle IsNot Nothing AndAlso Factura.Detalle.Tables.Count > 0 Then
                    For Each Linea As DataRow In Factura.Detalle.Tables(0).Rows
                        Dim Fila As DataRow = _DtDetalle.NewRow
                        Fila.Item("Articulo") = Linea.Item("Articulo_Id")
                        Fila.Item("Articulo_Nombre") = Linea.Item("Articulo_Nombre")
                        Fila.Item("Cantidad") = Linea.Item("Detalle_Cantidad")
                        Fila.Item("PrecioUnitario") = Linea.Item("Detalle_Precio_Unitario")
                        Fila.Item("Descuento") = Linea.Item("Detalle_Descuento_Monto")
                        Fila.Item("Gasto") = Linea.Item("Detalle_Gasto_Monto")
                        Fila.Item("Impuesto") = Linea.Item("Detalle_Impuesto_Monto")
                        Fila.Item("PrecioTotal") = Linea.Item("Detalle_Total")
                        _DtDetalle.Rows.Add(Fila)
                    Next
                End If
                _Cant_Lineas = _DtDetalle.Rows.Count

                If Not Construir_Email(pParam.Empresa, pParam.Sucursal) Then
                    Return False
                End If
            Next
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Enviar_Factura_Email")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
