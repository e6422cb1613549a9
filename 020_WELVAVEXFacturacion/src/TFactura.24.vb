' Writes the records that hang off an invoice, each keyed by the invoice columns held in _Cols or
' by rows of the DataSet _Data. One routine sends the invoice key to the SAP receivables stored
' procedure, another queues the document as not yet sent, and two more copy the "FacturaExpress"
' and "ServExterno" tables row by row into their own tables. Every routine uses the connection of
' _Transaccion and returns a Boolean. On failure they leave the reason in _MsgError instead of
' throwing. Only Insertar_Relacion_Factura_Express opens, commits or rolls back a transaction
' itself.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Catalogos
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports NReco.PdfGenerator
Imports System.Math
Imports WELVAVEX.Inventario
Imports WELVAVEX.InterfazAPI
Imports WELVAVEX.Parametros

Partial Public Class TFactura
    Inherits TManagerTable


#Region " Variables Locales "
#End Region

#Region "Facturas SAP Cuentas Por Cobrar"
    ''' <summary>
    ''' Passes the invoice key to the receivables stored procedure as five unnamed input parameters.
    ''' They go in the order Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id.
    ''' </summary>
    Protected Function Insertar_Factura_CXC_SAP() As Boolean
        Try
            ' Runs on the connection of _Transaccion, so its work joins whatever transaction the
            ' caller has open. It neither begins nor commits one.
            Dim _Store_Procedure As New WELVAVEX.AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            _Store_Procedure.SpName = "PV_Interface_Facturas_SAP"

            _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Emp_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.TipoDoc_id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Suc_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Caja_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            _Store_Procedure.Param(New WELVAVEX.AccesoDatos.TValue(_Cols.Factura_Id), WELVAVEX.AccesoDatos.TTipoParamSP.Input)
            ' A failed Execute is turned into an exception, so both kinds of failure reach the
            ' single Catch. There the message gets the "Facturas en CXC " prefix and the function
            ' returns False rather than throwing.
            If Not _Store_Procedure.Execute() Then Throw New Exception(_Store_Procedure.MSG_Error)
            Return True
        Catch ex As Exception
            _MsgError = "Facturas en CXC " & ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Cola Documento"
    ''' <summary>
    ''' Adds one row to the document queue for the current invoice. The row takes its key from
    ''' _Cols, its document type from TipoFactura and its class from pClasificacion.
    ''' </summary>
    Private Function Insertar_Cola_Documento(ByVal pClasificacion As String) As Boolean
        Try
            Dim _Insert As New TInsert(Me._Transaccion.Conexion)
            _Insert.Table = "Fas_Cola_Documento"
            _Insert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Insert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Insert.Into("Bodega_Id", New TValue(_Cols.Bodega_Id))
            _Insert.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            _Insert.Into("Doc_Clasificacion", New TValue(pClasificacion))
            _Insert.Into("Doc_Tipo", New TValue(TipoFactura))
            _Insert.Into("Doc_Id", New TValue(_Cols.Factura_Id))
            _Insert.Into("Subdoc_Id", New TValue(_Cols.SubDoc_id))
            ' Each queued row starts with Doc_Enviado set to False, marking it as pending.
            _Insert.Into("Doc_Enviado", New TValue(False))
            _Insert.Into("Doc_Fecha", New TValue(_Cols.Fecha))

            ' Both failure paths, a False from Execute and an exception, log the text through
            ' MENSAJES.Metodos.Save_Msg and copy it to _MsgError. The other routines here only set
            ' _MsgError.
            If _Insert.Execute() Then
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Insert.MSG_Error, "Insert")
                _MsgError = _Insert.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "TICKETS EXPRESS"

    ''' <summary>
    ''' When _Data has no "FacturaExpress" table, nothing is written and the result is True.
    ''' Otherwise every row is inserted and its order is then moved to the invoiced state. The key
    ''' values come from each row, not from _Cols.
    ''' </summary>
    Private Function Insertar_Express(ByVal pUsuario As Integer) As Boolean
        Try
            If _Data.Tables.Contains("FacturaExpress") Then
                Dim _RowProducto As DataRow
                Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

                For Each _RowProducto In _Data.Tables("FacturaExpress").Rows
                    ' One TInsert serves every row, so it is cleared and its table is set again at
                    ' the top of each pass.
                    _Insert.Clear()
                    _Insert.Table = "Exp_Factura_Express"

                    _Insert.Into("Emp_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Emp_Id")))
                    _Insert.Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("TipoDoc_id")))
                    _Insert.Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Suc_Id")))
                    _Insert.Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Caja_Id")))
                    _Insert.Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Factura_Id")))
                    _Insert.Into("CC_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("CC_Id")))
                    ' Later on, Emp_Id and CC_Id are converted with CInt and Orden_Id with CLng. A
                    ' DBNull or non-numeric value in these columns fails the conversion and ends
                    ' in the Catch.
                    _Insert.Into("Orden_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Orden_Id")))
                    _Insert.Into("Cierre_Id", New WELVAVEX.AccesoDatos.TValue(_RowProducto.Item("Cierre_Id")))

                    ' The error text includes the generated SQL. The first failed row stops the
                    ' loop, and rows already handled stay written on the connection until the
                    ' caller rolls back. Express_Pasa_Orden_Estado_Facturada reports failure
                    ' through _MsgError, which is rethrown and then gets the "FacturaExpress "
                    ' prefix.
                    If Not _Insert.Execute() Then Throw New Exception(_Insert.MSG_Error & " " & _Insert.SQL)

                    'Actualizar la Orden de Servicio a Facturada..
                    If Not Express_Pasa_Orden_Estado_Facturada(CInt(_RowProducto.Item("Emp_Id")), CInt(_RowProducto.Item("CC_Id")), CLng(_RowProducto.Item("Orden_Id")), pUsuario) Then Throw New Exception(_MsgError)
                Next
            End If
            Return True
        Catch ex As Exception
            _MsgError = "FacturaExpress " & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Tickets Servicios Externos"
    ''' <summary>
    ''' Copies every "ServExterno" row into Ticket_Detalle_ServExterno, using the same 36 column
    ''' names on both sides. A column missing from the DataTable makes the row lookup throw. That
    ''' exception is caught and reported with the "ServExterno " prefix.
    ''' </summary>
    Protected Function Insertar_Detalle_ServExterno() As Boolean
        Try
            Dim _Cont As Integer = 0
            Dim _RowDetalle As DataRow
            Dim _Insert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)

            If _Data.Tables.Contains("ServExterno") Then
                For Each _RowDetalle In _Data.Tables("ServExterno").Rows
                    With _Insert
                        .Clear()
                        _Cont += 1

                        .Table = "Ticket_Detalle_ServExterno"

                        .Into("Emp_id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Emp_id")))
                        .Into("TipoDoc_id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("TipoDoc_id")))
                        .Into("Suc_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Suc_Id")))
                        .Into("Caja_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Caja_Id")))
                        .Into("Factura_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Factura_Id")))
                        .Into("Servicio_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Id")))
                        .Into("Servicio_Nombre", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Nombre")))
                        .Into("Autorizador_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Autorizador_Id")))
                        .Into("FechaTransaccion", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("FechaTransaccion")))
                        .Into("Articulo_Id", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Articulo_Id")))
                        .Into("Articulo_Nombre", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Articulo_Nombre")))
                        .Into("pMonto", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pMonto")))
                        .Into("pApMaterno", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pApMaterno")))
                        .Into("pSKU", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pSKU")))
                        .Into("pTipoMensaje", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pTipoMensaje")))
                        .Into("pTipoServicio", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pTipoServicio")))
                        .Into("rCodigoRespuesta", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("rCodigoRespuesta")))
                        .Into("Proveedor", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Proveedor")))
                        .Into("NumAutorizacion", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("NumAutorizacion")))
                        .Into("Mensaje", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Mensaje")))
                        .Into("pReferencia", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("pReferencia")))
                        .Into("Comision", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Comision")))
                        .Into("Servicio_Agencia", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Agencia")))
                        .Into("Servicio_Empresa", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Empresa")))
                        .Into("Servicio_Llave_Consulta", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Llave_Consulta")))
                        .Into("Servicio_Recibo_Cliente", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Cliente")))
                        .Into("Servicio_Recibo_Numero", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Numero")))
                        .Into("Servicio_Recibo_Periodo", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Periodo")))
                        .Into("Servicio_Recibo_Vencimiento", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Vencimiento")))
                        .Into("Servicio_Recibo_Conceptos_Informativos", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Conceptos_Informativos")))
                        .Into("Servicio_Recibo_Conceptos_Pagos", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Conceptos_Pagos")))
                        .Into("Servicio_Recibo_Consecutivo", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Consecutivo")))
                        .Into("Servicio_Recibo_Moneda", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Moneda")))
                        .Into("Servicio_Recibo_Estado", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Servicio_Recibo_Estado")))
                        .Into("Factura_Servicio_Externo", New WELVAVEX.AccesoDatos.TValue(_RowDetalle("Factura_Servicio_Externo")))
                        .Into("Factura_Moneda_Tipo_Cambio", New TValue(_RowDetalle("Factura_Moneda_Tipo_Cambio")))

                        ' A failed insert returns False straight from inside the loop without
                        ' throwing. Earlier rows remain inserted, and the message carries the SQL
                        ' text.
                        If Not .Execute Then
                            _MsgError = "ServExterno " & .MSG_Error & " " & .SQL
                            Return False
                        End If
                    End With
                Next
            End If
            ' A missing "ServExterno" table is not an error. The result is True with nothing
            ' written.
            Return True
        Catch ex As Exception
            _MsgError = "ServExterno " & ex.Message
            Return False
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Links invoices already written to their express orders: the "FacturaExpress" rows of
    ''' _Data go through Insertar_Express (as when an invoice is written) in one transaction.
    ''' </summary>
    Public Function Insertar_Relacion_Factura_Express(ByVal pUsuario_Id As Integer) As Boolean
        ' The transaction is opened here, so the inserts and state changes made through it by
        ' Insertar_Express are kept together. It is committed only when every row succeeds.
        ' Exceptions thrown by BeginTransaction, Commit or RollBack are not caught in this
        ' function.
        Me._Transaccion.BeginTransaction()
        If Insertar_Express(pUsuario_Id) Then
            Me._Transaccion.Commit()
            Return True
        End If
        ' Any failed row undoes the work done on this transaction for earlier rows. The caller
        ' then finds the reason in _MsgError.
        Me._Transaccion.RollBack()
        Return False
    End Function

End Class
