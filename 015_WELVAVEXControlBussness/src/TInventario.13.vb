' Exposes dispatch, delivery-guide, CEDI ticket and pre-invoice/proforma operations as thin
' wrappers over the CentroDistribucion, Inventario and Facturacion data classes. Every public
' method follows one pattern: ValidarConexion checks the connection string, a data object is built
' on the shared _Transaccion.Conexion, and inputs are copied into its Col, Cols_Lote or Data
' members. One method of that data object is then called, and the connection is closed in Finally
' whatever the outcome. String-returning methods report success as an empty string (or "ID:" plus
' the new key for inserts) and failure as the error text. DataSet-returning methods return the
' object's Data or a GenereDSError set, and record-returning methods signal failure with Nothing.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports Welvavex.Parametros

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Despacho"

    ''' <summary>
    ''' Loads the dispatch article/lot detail for one order and sub-order, filtered by pParam. The
    ''' Return sits inside Try, so Finally still closes the connection before the caller receives
    ''' the DataSet, which must therefore already hold its rows in memory. A data-object failure, a
    ''' rejected connection and an exception all come back as a GenereDSError set, so callers
    ''' inspect the returned set instead of catching exceptions.
    ''' </summary>
    Public Function Despacho_Lista_ArticuloLote(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If Obj.ListDetalle_ArticuloLote(pParam, pPedido_Id, pSubPedido_Id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                ' The rejection text here is "Conexion invalid!", unlike the accented "Conexión
                ' inválida!" used by the TGuia and TBoletaCEDI wrappers, so callers matching on
                ' the message must handle both spellings.
                Return GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including a rejected connection string, so the shared connection
            ' is left closed whenever this method returns.
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Saves the complete lot detail of a dispatch. The lot record goes in Cols_Lote and the detail
    ''' rows in Data, and both are assigned before Insertar_Detalle_Lote_Completo, which takes no
    ''' arguments and so works only from that object state. Returns an empty string on success and
    ''' the error text otherwise.
    ''' </summary>
    Public Function Despacho_Detalle_Lote_Insert(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pDetalleLote As TRegDespachoDetalleLote) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                Obj.Cols_Lote = pDetalleLote
                Obj.Data = pDatos
                If Not Obj.Insertar_Detalle_Lote_Completo Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Lists the lots tied to a dispatch. The company, branch, CEDI, order and sub-order keys pass
    ''' straight to Consulta_Lotes_Despacho with no filter object, so the caller must supply every
    ''' key.
    ''' </summary>
    Public Function Despacho_Consulta_Lotes_Relacionados(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCedi_Id As Integer, ByVal pPedido_Id As Integer, ByVal pSubPedido_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If Obj.Consulta_Lotes_Despacho(pEmp_Id, pSuc_Id, pCedi_Id, pPedido_Id, pSubPedido_Id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "TGuia"

    ''' <summary>
    ''' Inserta un nuevo registro de TGuia
    ''' </summary>
    ''' <param name="pConexion">Conexion (String Connection DB)</param>
    ''' <param name="pDatos">Datos (TRegGuia Object)</param>
    ''' <returns>Resultado (String)</returns>
    Public Function Guia_Insert(ByVal pConexion As String, ByVal pDatos As TRegGuia) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Obj.Insert() Then
                    ' On success the result is "ID:" followed by Obj.Col.Guia_id as read after
                    ' Insert, e.g. "ID:57" for guide 57. Callers tell success from failure by this
                    ' prefix, since the error branch returns bare MSG_Error text.
                    value = "ID:" & Obj.Col.Guia_id
                Else
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Updates a guide from the whole TRegGuia record. An empty string is the only success signal,
    ''' and any other text is the error.
    ''' </summary>
    Public Function Guia_Update(ByVal pConexion As String, ByVal pDatos As TRegGuia) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col = pDatos
                If Not Obj.Modify Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Deletion needs only the company and guide key. These are written into the Col held by the
    ''' TGuia object, and Remove is called without arguments.
    ''' </summary>
    Public Function Guia_Delete(ByVal pConexion As String, pEmp_id As Integer, pGuia_id As Integer) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Guia_id = pGuia_id
                If Not Obj.Remove Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Returns the loaded TRegGuia or Nothing. A rejected connection, a false ListKey and an
    ''' exception all collapse into Nothing with no error text, so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Public Function Guia_ListKey(ByVal pConexion As String, pEmp_id As Integer, pGuia_id As Integer) As TRegGuia
        Dim objRes As TRegGuia = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Guia_id = pGuia_id
                If Obj.ListKey() Then
                    objRes = Obj.Col
                End If
            End If
        Catch ex As Exception
            ' The exception message is dropped here, whereas the string and DataSet wrappers in
            ' this class hand it back to the caller.
            objRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return objRes
    End Function
    ''' <summary>
    ''' Lists guides matching pParam, passed unchanged to TGuia.List. Failures come back as a
    ''' GenereDSError set.
    ''' </summary>
    Public Function Guia_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fetches the returns recorded against one guide within a CEDI. The company, guide and CEDI
    ''' keys are passed as arguments rather than through Col.
    ''' </summary>
    Public Function Guia_Obtener_Devoluciones(ByVal pConexion As String, pEmp_Id As Integer, pGuia_Id As Integer, pCedi_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                If Obj.Obtener_Devoluciones(pEmp_Id, pGuia_Id, pCedi_Id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Applies a guide. The applying user is stored as Usuario_Aplica on Col next to the key, so
    ''' Aplicar receives everything through object state rather than parameters.
    ''' </summary>
    Public Function Guia_Aplicar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pUsuario_id As Integer) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Guia_id = pGuia_id
                Obj.Col.Usuario_Aplica = pUsuario_id
                If Not Obj.Aplicar Then
                    value = Obj.MSG_Error
                End If

            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Settles a guide. pDatos is assigned to Col first and the explicit pEmp_id and pGuia_id are
    ''' written over it, so the key arguments win over any key carried in pDatos; swapping the order
    ''' would let the Col assignment discard them. The cash register, user, warehouse and returns
    ''' DataSet go to Liquidar as arguments.
    ''' </summary>
    Public Function Guia_Liquidar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pDatos As TRegGuia, ByVal pCaja As Integer, ByVal pUsuario_id As Integer, ByVal pBodega As Integer, ByVal dsDevoluciones As DataSet) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col = pDatos
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Guia_id = pGuia_id
                If Not Obj.Liquidar(pCaja, pUsuario_id, pBodega, dsDevoluciones) Then
                    value = Obj.MSG_Error
                End If

            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Stores a settlement without calling Liquidar. It uses the same overwrite order as
    ''' Guia_Liquidar for the key and records the caller as Usuario_Crea. The returns DataSet is the
    ''' only argument to Guardar_Liquidacion.
    ''' </summary>
    Public Function Guia_Guardar_Liquidacion(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pGuia_id As Integer, ByVal pDatos As TRegGuia, ByVal dsDevoluciones As DataSet, ByVal pUsuario_Id As Integer) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col = pDatos
                Obj.Col.Emp_id = pEmp_id
                Obj.Col.Guia_id = pGuia_id
                Obj.Col.Usuario_Crea = pUsuario_Id
                If Not Obj.Guardar_Liquidacion(dsDevoluciones) Then
                    value = Obj.MSG_Error
                End If

            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Loads the print data for one guide, identified by the company and guide key set on Col
    ''' before Imprimir is called.
    ''' </summary>
    Public Function Guia_Imprimir(ByVal pConexion As String, pEmp_Id As Integer, pGuia_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_Id
                Obj.Col.Guia_id = pGuia_Id

                If Obj.Imprimir Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If


            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists a company's guides between two dates. The company goes on Col, while the date range is
    ''' passed as arguments to Lista_x_Fechas.
    ''' </summary>
    Public Function Guia_Lista_x_Fechas(ByVal pConexion As String, pEmp_Id As Integer, pFecha_Inicial As Date, pFecha_Final As Date) As DataSet
        Try
            If ValidarConexion(pConexion) Then

                Dim Obj As New CentroDistribucion.TGuia(_Transaccion.Conexion)
                Obj.Col.Emp_id = pEmp_Id

                If Obj.Lista_x_Fechas(pFecha_Inicial, pFecha_Final) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If


            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "TBoletaCEDI"

    ''' <summary>
    ''' Inserts a CEDI ticket from a DataSet rather than a typed record, with the whole payload
    ''' handed over through Obj.Data.
    ''' </summary>
    Public Function Boleta_CEDI_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Data = pDatos
                If Not Obj.Insert Then
                    value = Obj.MSG_Error
                Else
                    ' The new key is read from Obj.Col.Boleta_Id after Insert, not from pDatos, so
                    ' Boleta_Id 12 yields "ID:12". The branch order is the reverse of Guia_Insert,
                    ' but the result contract is the same.
                    value = "ID:" & Obj.Col.Boleta_Id
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Updates a ticket from the DataSet in Obj.Data. An empty string means success.
    ''' </summary>
    Public Function Boleta_CEDI_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Data = pDatos
                If Not Obj.Modify Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' The deletion key has five fields including Pedido_Id, while Boleta_CEDI_ListKey locates a
    ''' ticket with only four, without the order.
    ''' </summary>
    Public Function Boleta_CEDI_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer, pPedido_Id As Integer) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Bodega_Id = pBodega_Id
                Obj.Col.Boleta_Id = pBoleta_Id
                Obj.Col.Pedido_Id = pPedido_Id
                If Not Obj.Remove Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Loads one ticket by company, branch, warehouse and ticket key, returned as a DataSet rather
    ''' than a typed record.
    ''' </summary>
    Public Function Boleta_CEDI_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pBoleta_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Bodega_Id = pBodega_Id
                Obj.Col.Boleta_Id = pBoleta_Id
                If Obj.ListKey() Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    Public Function Boleta_CEDI_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                If Obj.List(pParam) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Estado is placed on Col together with the company and branch, so ListXFechas receives the
    ''' status filter through object state and the date range through its arguments.
    ''' </summary>
    Public Function Boleta_CEDI_ListXFechas(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, ByVal pEstado As String, ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Estado = pEstado
                If Obj.ListXFechas(pFecha_Inicial, pFecha_Final) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Applies the ticket described by pDatos. The rejection text here has no closing exclamation
    ''' mark, unlike the other TBoletaCEDI wrappers.
    ''' </summary>
    Public Function Boleta_CEDI_Aplicar(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Data = pDatos
                If Not Obj.Aplicar Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Same flow as Boleta_CEDI_Aplicar, but calls AplicarRecibidoProveedor on the ticket in
    ''' pDatos.
    ''' </summary>
    Public Function Boleta_CEDI_AplicarRecibidoProveedor(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Data = pDatos
                If Not Obj.AplicarRecibidoProveedor Then
                    value = Obj.MSG_Error
                End If
            Else
                value = "Conexión inválida"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function
    ''' <summary>
    ''' Returns whatever string ConsultaPedidoEnBoleta produces, with no success/error split. The
    ''' rejection text and exception messages come back through the same string, so callers must
    ''' know that method's result format to interpret it. The CEDI key goes into Col.Cedi.
    ''' </summary>
    Public Function Boleta_CEDI_ConsultaPedido(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pCedi_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As String
        Dim value As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Inventario.TBoletaCEDI(_Transaccion.Conexion)
                Obj.Col.Emp_Id = pEmp_Id
                Obj.Col.Suc_Id = pSuc_Id
                Obj.Col.Cedi = pCedi_Id
                Obj.Col.Pedido_Id = pPedido_Id
                Obj.Col.SubPedido_Id = pSubPedido_Id
                value = Obj.ConsultaPedidoEnBoleta()
            Else
                value = "Conexión inválida!"
            End If
        Catch ex As Exception
            value = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return value
    End Function

#End Region

#Region "Prefactura - Proforma"

    ''' <summary>
    ''' Resolves a scanned article into an invoice line for a customer and quantity. The remaining
    ''' ListScaneo arguments are fixed literals (-1, -1, 0, 0, "0", 0, 0) that callers of this
    ''' overload cannot change. On any failure the result is Nothing and MSG_Error is lost; the
    ''' ten-argument overload keeps it.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCantidad As Integer) As TRegFacturaLinea
        Dim objRes As TRegFacturaLinea = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Obj.ListScaneo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, -1, -1, 0, 0, "0", 0, 0) Then
                    objRes = Obj.Col
                End If
            End If
        Catch ex As Exception
            objRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return objRes
    End Function
    ''' <summary>
    ''' Same lookup, but the caller controls whether articles with errors are shown and passes the
    ''' payment-form discount and card ids; 0 is sent as the last ListScaneo argument.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCantidad As Integer,
                                                       ByVal pMostrarArtsConError As Boolean, ByVal pForma_Pago_Descuento As Integer, ByVal pForma_Pago_Tarjeta_Id As Integer) As TRegFacturaLinea
        Dim objRes As TRegFacturaLinea = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Facturacion.TFacturaLinea(_Transaccion.Conexion)

                If Obj.ListScaneo(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCantidad, pMostrarArtsConError, pForma_Pago_Descuento, pForma_Pago_Tarjeta_Id, 0) Then

                    objRes = Obj.Col
                    ' The error text is copied even on success, so callers must check Msg_Error on
                    ' a found line as well as on a failed one.
                    objRes.Msg_Error = Obj.MSG_Error

                Else

                    ' On failure a new, empty TRegFacturaLinea carries only the error text. With a
                    ' valid connection and no exception this overload therefore never returns
                    ' Nothing; Nothing means a rejected connection or an exception.
                    objRes = New TRegFacturaLinea
                    objRes.Msg_Error = Obj.MSG_Error

                End If

            End If
        Catch ex As Exception
            objRes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return objRes
    End Function
    ''' <summary>
    ''' Lists candidate articles for the web agent, matching the article id, customer and category.
    ''' Unlike the scan lookups, it returns a DataSet of rows instead of a single line.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, pCliente_id As Integer, ByVal pCategoria_Id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Obj.ListKey_AgenteWeb(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCategoria_Id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Fetches the temporary articles held for a user, customer and warehouse within a company and
    ''' branch, returned as a DataSet.
    ''' </summary>
    Public Function PrefacProforma_Obtener_Articulos_Temporales(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pUsuario_id As Integer, ByVal pCliente_id As Integer, ByVal pBod_id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Obj.ListKey_AgenteWebArticulosTemporales(pEmp_id, pSuc_id, pUsuario_id, pCliente_id, pBod_id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists suggested articles for a given article and customer through
    ''' ListKey_Sugeridos_AgenteWeb, following the same DataSet-or-GenereDSError contract as the
    ''' other list wrappers.
    ''' </summary>
    Public Function PrefacProforma_Determinar_Articulos_Sugeridos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, pCliente_id As Integer) As DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim Obj As New Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Obj.ListKey_Sugeridos_AgenteWeb(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id) Then
                    Return Obj.Data
                Else
                    Return GenereDSError(Obj.MSG_Error)
                End If
            Else
                Return GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Return GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
