' Business-layer entry points for repair spare parts, web order status, uploaded files, client
' cards and provider branches. Each method follows one pattern: check pConexion with
' ValidarConexion, build a table-access object on the shared _Transaccion.Conexion, run a single
' operation, then close that connection in Finally. Outcomes come back in three shapes: a string
' that is "" on success and error text otherwise, a DataSet that is either data or one built by
' GenereDSError, or a record or list that is Nothing on any failure. Because every call closes the
' shared connection, callers pass pConexion again on each call. The spare-part insert, apply and
' unapply methods also write a log entry for the repair through TTallerReparacion, but only after
' the main operation succeeds.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Public Class TCatalogo
    Inherits TControlBusiness

#Region "TALLER REPARACION REPUESTO"

    ''' <summary>
    ''' Inserts the spare-part record in pDatos with the detail rows in pDetalle, then logs
    ''' "repuestos" against the repair. Returns "" on success. Otherwise it returns MSG_Error, the
    ''' fixed invalid-connection text or the exception message.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Insert(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col = pDatos
                lDatos.Data = pDetalle
                ' The log step sits in the Else branch, so a failed Insert writes no log entry and
                ' Msg keeps MSG_Error.
                If Not lDatos.Insert Then
                    Msg = lDatos.MSG_Error
                Else
                    ' A second table object on the same connection gets only the repair key
                    ' (Emp_Id, Taller_Id, Reparacion_Id) from pDatos. Insertar_Bitacora's result
                    ' is ignored, so a log entry that is not written leaves Msg as "" unless it
                    ' throws.
                    Dim lDatos1 As New TTallerReparacion(_Transaccion.Conexion)
                    lDatos1.Col.Emp_Id = pDatos.Emp_Id
                    lDatos1.Col.Taller_Id = pDatos.Taller_Id
                    lDatos1.Col.Reparacion_Id = pDatos.Reparacion_Id
                    lDatos1.Insertar_Bitacora("repuestos")
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            ' An exception from Insert or from the logging step ends up here. An exception from
            ' the logging step means the spare-part insert has already run, yet the caller still
            ' gets an error message.
            Msg = ex.Message
        Finally
            ' Runs on success, failure and exception alike, so the shared connection is closed
            ' before the message is returned.
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Same flow as the insert, but calls Aplicar with pEsGarantia passed through unchanged and
    ''' logs "aplicarrepuestos". Both pDatos and pDetalle are loaded before the call, so Aplicar
    ''' works on the same record and detail shape that Insert uses.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Aplicar(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet, pEsGarantia As Boolean) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col = pDatos
                lDatos.Data = pDetalle
                If Not lDatos.Aplicar(pEsGarantia) Then
                    Msg = lDatos.MSG_Error
                Else
                    Dim lDatos1 As New TTallerReparacion(_Transaccion.Conexion)
                    lDatos1.Col.Emp_Id = pDatos.Emp_Id
                    lDatos1.Col.Taller_Id = pDatos.Taller_Id
                    lDatos1.Col.Reparacion_Id = pDatos.Reparacion_Id
                    ' The log label is the only difference from the insert and unapply paths; keep
                    ' the three labels distinct so log entries can tell the operations apart.
                    lDatos1.Insertar_Bitacora("aplicarrepuestos")
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' Mirror of Aplicar. It calls Desaplicar with the same warranty flag and logs
    ''' "desaplicarrepuestos" only if Desaplicar returns True.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Desaplicar(pConexion As String, pDatos As TRegTallerRepuesto, pDetalle As DataSet, pEsGarantia As Boolean) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col = pDatos
                lDatos.Data = pDetalle
                If Not lDatos.Desaplicar(pEsGarantia) Then
                    Msg = lDatos.MSG_Error
                Else
                    Dim lDatos1 As New TTallerReparacion(_Transaccion.Conexion)
                    lDatos1.Col.Emp_Id = pDatos.Emp_Id
                    lDatos1.Col.Taller_Id = pDatos.Taller_Id
                    lDatos1.Col.Reparacion_Id = pDatos.Reparacion_Id
                    lDatos1.Insertar_Bitacora("desaplicarrepuestos")
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Updates the spare-part record only. No detail DataSet is supplied and no log entry is
    ''' written, unlike insert, apply and unapply.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Update(pConexion As String, pDatos As TRegTallerRepuesto) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Modify Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' Fills the four-part key (company, workshop, repair, part) on the Col of a fresh object and
    ''' calls Remove. No log entry is written for deletes.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Delete(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Taller_Id = pTaller_Id
                lDatos.Col.Reparacion_Id = pReparacion_Id
                lDatos.Col.Repuesto_Id = pRepuesto_Id
                If Not lDatos.Remove Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' Returns the record that ListKey filled, or Nothing. Nothing covers three cases: an invalid
    ''' connection, ListKey returning False, or an exception. The caller cannot tell these apart and
    ''' gets no error text.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_ListKey(pConexion As String, pEmp_Id As Integer, pTaller_Id As Integer, pReparacion_Id As Long, pRepuesto_Id As Long) As TRegTallerRepuesto
        Dim regTallerRepuesto As TRegTallerRepuesto = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Taller_Id = pTaller_Id
                lDatos.Col.Reparacion_Id = pReparacion_Id
                lDatos.Col.Repuesto_Id = pRepuesto_Id
                If lDatos.ListKey Then
                    ' Col is handed back after ListKey has filled it from the key set above.
                    regTallerRepuesto = lDatos.Col
                End If
            End If
        Catch ex As Exception
            regTallerRepuesto = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return regTallerRepuesto
    End Function

    ''' <summary>
    ''' Returns the list DataSet for the filter. Each failure path returns a DataSet built by
    ''' GenereDSError rather than Nothing, so callers must inspect the DataSet to detect an error.
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TTallerRepuesto(_Transaccion.Conexion)
                If lDatos.List(pParam) Then
                    Ds = lDatos.Data
                Else
                    Ds = GenereDSError(lDatos.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Returns Verificar_Existencia's count for one article in a branch warehouse. Note that
    ''' pBod_Id maps to Col.Bodega_Id. An invalid connection or an exception also returns 0, so 0
    ''' cannot distinguish "none found" from "check failed".
    ''' </summary>
    Public Function Taller_Reparacion_Repuesto_Verificar_Existencia(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBod_Id As Integer, pArt_Id As String) As Integer
        Try
            If ValidarConexion(pConexion) = True Then
                With New TTallerRepuesto(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Bodega_Id = pBod_Id
                    .Col.Articulo_Id = pArt_Id
                    ' Returning from inside the With block still runs Finally, so the connection
                    ' closes after the value has been obtained.
                    Return .Verificar_Existencia()
                End With
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


#End Region

#Region "Carga_Excell"
    ''' <summary>
    ''' Loads the workbook at pArchivoRutaExcell through TExcell. Unlike the other methods, it does
    ''' not call ValidarConexion and uses whatever _Transaccion.Conexion currently holds.
    ''' </summary>
    Public Function Carga_Excell(pArchivoRutaExcell As String) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            Ds = (New TExcell(_Transaccion.Conexion)).Carga_Excell(pArchivoRutaExcell)
            ' A Nothing result from TExcell is reported with the invalid-connection text, even
            ' though no connection check happened here.
            If IsNothing(Ds) Then
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function
#End Region

#Region "ARCHIVO FTP"

    ''' <summary>
    ''' Inserts one file record from pDatos and returns "" on success or the error text. No
    ''' generated ID is returned, unlike Sucursal_Proveedor_Insert.
    ''' </summary>
    Public Function Archivo_Insert(pConexion As String, pDatos As TRegArchivo) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TArchivo(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Insert Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

#End Region


    ''' <summary>
    ''' Lists web order statuses for a company, client and branch through
    ''' TConsultaStatus.List_Status. The argument order there is company, client, branch. Errors
    ''' come back as a DataSet built by GenereDSError.
    ''' </summary>
    Public Function Pedido_Web_Status_List(pConexion As String, pEmp_id As Integer, pCliente_id As Long, pSuc_id As Integer) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TConsultaStatus(_Transaccion.Conexion)
                If lDatos.List_Status(pEmp_id, pCliente_id, pSuc_id) Then
                    Ds = lDatos.Data
                Else
                    Ds = GenereDSError(lDatos.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Lists the status detail for one prefactura and process in a branch. The key is passed
    ''' straight to List_Status_Detail in the order company, branch, prefactura, process.
    ''' </summary>
    Public Function Pedido_Web_Status_List_Detalle(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pProceso_id As Long) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TPedidoWebEstatusDetalle(_Transaccion.Conexion)
                If lDatos.List_Status_Detalle(pEmp_id, pSuc_id, pPrefactura_id, pProceso_id) Then
                    Ds = lDatos.Data
                Else
                    Ds = GenereDSError(lDatos.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

    ''' <summary>
    ''' Only Emp_Id is set on the TArchivo record, so pending web orders for prefactura are
    ''' determined per company across all branches that the call covers. The rows come back in
    ''' lDatos.Data.
    ''' </summary>
    Public Function Pedido_Web_Determinar_Pedidos_Web_Pendientes_Prefactura(pConexion As String, pEmp_Id As Integer) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TArchivo(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                If lDatos.Determinar_Pedidos_Web_Pendientes_Prefactura Then
                    Ds = lDatos.Data
                Else
                    Ds = GenereDSError(lDatos.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function


    ''' <summary>
    ''' Marks one web order as processed through TArchivo.Pedido_Web_Procesado, keyed by company,
    ''' web order and branch. Returns "" on success.
    ''' </summary>
    Public Function Pedido_Web_Actualiza_Estado(pConexion As String, pEmp_Id As Integer, pPedidoWeb_Id As Integer, pSuc_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TArchivo(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                ' pPedidoWeb_Id arrives as Integer here, while Pedido_Web_Estatus_ListKey takes
                ' the web order id as Long.
                lDatos.Col.PedidoWeb_id = pPedidoWeb_Id
                lDatos.Col.Suc_Id = pSuc_Id
                If Not lDatos.Pedido_Web_Procesado Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


#Region "Pedido_Web_Estatus"
    ''' <summary>
    ''' Inserts a status header from pDatos together with a single detail record. The detail is
    ''' passed as an argument to Insertar rather than through Data, unlike the spare-part insert
    ''' that uses a DataSet.
    ''' </summary>
    Public Function Pedido_Web_Estatus_Insertar(pConexion As String, pDatos As TRegPedidoWebEstatus, pDetalle As TRegPedidoWebEstatusDetalle) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TPedidoWebEstatus(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Insertar(pDetalle) Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' Updates the status header only. Detail records are not touched by this call.
    ''' </summary>
    Public Function Pedido_Web_Estatus_Update(pConexion As String, pDatos As TRegPedidoWebEstatus) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TPedidoWebEstatus(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Modify Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

    ''' <summary>
    ''' Reads one status header by company, branch, prefactura and web order. Returns Nothing if the
    ''' connection is invalid, the row is not found or an exception occurs.
    ''' </summary>
    Public Function Pedido_Web_Estatus_ListKey(pConexion As String, pEmp_id As Integer, pSuc_id As Integer, pPrefactura_id As Long, pPedidoweb_id As Long) As TRegPedidoWebEstatus
        Dim reg As TRegPedidoWebEstatus = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TPedidoWebEstatus(_Transaccion.Conexion)
                lDatos.Col.Emp_id = pEmp_id
                lDatos.Col.Suc_id = pSuc_id
                lDatos.Col.Prefactura_id = pPrefactura_id
                lDatos.Col.Pedidoweb_id = pPedidoweb_id
                If lDatos.ListKey Then
                    reg = lDatos.Col
                End If
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function

    ''' <summary>
    ''' Filtered status list, with the same DataSet error convention as the other list methods.
    ''' </summary>
    Public Function Pedido_Web_Estatus_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim Ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TPedidoWebEstatus(_Transaccion.Conexion)
                If lDatos.List(pParam) Then
                    Ds = lDatos.Data
                Else
                    Ds = GenereDSError(lDatos.MSG_Error)
                End If
            Else
                Ds = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Ds
    End Function

#End Region


#Region "CLIENTE TARJETA"

    ''' <summary>
    ''' Inserts one client card record and returns "" or the error text.
    ''' </summary>
    Public Function Cliente_Tarjeta_Insert(pConexion As String, pDatos As TRegClienteTarjeta) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TClienteTarjeta(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Insert Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Updates the card record in pDatos through Modify; the key fields inside pDatos select the
    ''' row.
    ''' </summary>
    Public Function Cliente_Tarjeta_Update(pConexion As String, pDatos As TRegClienteTarjeta) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TClienteTarjeta(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Modify Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Deletes one card detail identified by company, client and card-detail id.
    ''' </summary>
    Public Function Cliente_Tarjeta_Delete(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TClienteTarjeta(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Cliente_Id = pCliente_Id
                lDatos.Col.Tarjeta_Detalle_Id = pTarjeta_Detalle_Id
                If Not lDatos.Remove Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Reads one card record by the same three-part key used for deletes. Returns Nothing on any
    ''' failure, with no error text.
    ''' </summary>
    Public Function Cliente_Tarjeta_ListKey(pConexion As String, pEmp_Id As Integer, pCliente_Id As Long, pTarjeta_Detalle_Id As Integer) As TRegClienteTarjeta
        Dim reg As TRegClienteTarjeta = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TClienteTarjeta(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Cliente_Id = pCliente_Id
                lDatos.Col.Tarjeta_Detalle_Id = pTarjeta_Detalle_Id
                If lDatos.ListKey Then
                    reg = lDatos.Col
                End If
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function


    ''' <summary>
    ''' Returns a typed list instead of a DataSet. An invalid connection or an exception yields
    ''' Nothing with no message, so callers must treat Nothing as "no result or error".
    ''' </summary>
    Public Function Cliente_Tarjeta_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegClienteTarjeta)
        Dim L As List(Of TRegClienteTarjeta) = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                L = (New TClienteTarjeta(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            L = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return L
    End Function


    ''' <summary>
    ''' Only Data is set; Col stays unset. The whole pData DataSet goes to Asociar_Tarjetas, which
    ''' links several cards in one call.
    ''' </summary>
    Public Function Cliente_Tarjeta_Asociar(pConexion As String, pData As DataSet) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TClienteTarjeta(_Transaccion.Conexion)
                lDatos.Data = pData
                If Not lDatos.Asociar_Tarjetas Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function

#End Region

#Region "SUCURSAL PROVEEDOR"

    ''' <summary>
    ''' Inserts a provider branch. On success it returns "ID:" followed by the Agencia_Id that Col
    ''' holds after Insert, so a successful call here is never "". For example, if Insert leaves
    ''' Agencia_Id = 7, the result is "ID:7".
    ''' </summary>
    Public Function Sucursal_Proveedor_Insert(pConexion As String, pDatos As TRegProveedorAgencia) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TProveedorAgencia(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Insert Then
                    Msg = lDatos.MSG_Error
                Else
                    ' Callers must check for the "ID:" prefix to detect success; testing for ""
                    ' alone would treat every successful insert as an error.
                    Msg = "ID:" & lDatos.Col.Agencia_Id
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Updates a provider branch and returns "" on success. Unlike insert, no ID is echoed back.
    ''' </summary>
    Public Function Sucursal_Proveedor_Update(pConexion As String, pDatos As TRegProveedorAgencia) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TProveedorAgencia(_Transaccion.Conexion)
                lDatos.Col = pDatos
                If Not lDatos.Modify Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Deletes the provider branch identified by company, provider and branch id.
    ''' </summary>
    Public Function Sucursal_Proveedor_Delete(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer) As String
        Dim Msg As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TProveedorAgencia(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Prov_Id = pProv_Id
                lDatos.Col.Agencia_Id = pAgencia_Id
                If Not lDatos.Remove Then
                    Msg = lDatos.MSG_Error
                End If
            Else
                Msg = "Conexion invalid!"
            End If
        Catch ex As Exception
            Msg = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Msg
    End Function


    ''' <summary>
    ''' Reads one provider branch by the same three-part key, returning Nothing on any failure.
    ''' </summary>
    Public Function Sucursal_Proveedor_ListKey(pConexion As String, pEmp_Id As Integer, pProv_Id As Integer, pAgencia_Id As Integer) As TRegProveedorAgencia
        Dim reg As TRegProveedorAgencia = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDatos As New TProveedorAgencia(_Transaccion.Conexion)
                lDatos.Col.Emp_Id = pEmp_Id
                lDatos.Col.Prov_Id = pProv_Id
                lDatos.Col.Agencia_Id = pAgencia_Id
                If lDatos.ListKey Then
                    reg = lDatos.Col
                End If
            End If
        Catch ex As Exception
            reg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return reg
    End Function


    ''' <summary>
    ''' Filtered typed list of provider branches. It is Nothing when the connection is invalid or an
    ''' exception occurs, with no error detail.
    ''' </summary>
    Public Function Sucursal_Proveedor_Lista(pConexion As String, pParam As ParamFilter) As List(Of TRegProveedorAgencia)
        Dim L As List(Of TRegProveedorAgencia) = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                L = (New TProveedorAgencia(_Transaccion.Conexion)).Lista(pParam)
            End If
        Catch ex As Exception
            L = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return L
    End Function

#End Region

End Class
