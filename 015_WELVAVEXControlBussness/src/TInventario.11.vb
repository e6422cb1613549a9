' Exposes order (Pedido) and dispatch (Despacho) operations of the inventory business layer as
' thin wrappers over TPedido and TDespacho. Every public method follows the same sequence. It
' validates pConexion with ValidarConexion, then builds the data object over the shared
' _Transaccion.Conexion. Next it loads keys into the object's Col record or a DataSet into its
' Data, and calls one operation. Finally it turns the Boolean result and MSG_Error into the
' caller's return shape: a DataSet from GenereDSError, a message string that is empty on success,
' or the msgError field of a TRegDataSet. Exceptions raised inside each Try are caught and
' returned in that same shape, and each Finally closes _Transaccion.Conexion, so every call must
' pass its own pConexion again.
Imports WELVAVEX.Compras
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario
Imports WELVAVEX.Reportes
Imports System.Data.SqlClient
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.ASIENTOSLDCOM
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.InterfazCedi
Imports WELVAVEX.Facturacion
Imports WELVAVEX.PlanLealtad

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Pedidos"

    ''' <summary>
    ''' Returns the orders matching pParam through TPedido.ConsultarPedidos_X_Fechas. When
    ''' ValidarConexion returns False, no branch assigns vData, so the caller receives Nothing
    ''' instead of an error DataSet.
    ''' </summary>
    Public Function Pedido_Consultar_X_Fechas(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim vData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                If vTable.ConsultarPedidos_X_Fechas(pParam) Then
                    vData = vTable.Data
                Else
                    vData = GenereDSError(vTable.MSG_Error)
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including a rejected connection and a caught exception, so the
            ' shared connection is closed before the result leaves the method.
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Same flow as the date query, but calls ListaDashboardInvWeb. pParam is passed through
    ''' untouched, so all filtering is decided inside TPedido, and a failed connection check again
    ''' yields Nothing.
    ''' </summary>
    Public Function Pedido_ListaDashboardInvWeb(ByVal pConexion As String,
                                               pParam As ParamFilter) As DataSet
        Dim vData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                If vTable.ListaDashboardInvWeb(pParam) Then
                    vData = vTable.Data
                Else
                    vData = GenereDSError(vTable.MSG_Error)
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Asks TPedido.SugerirArticulos for suggested items matching pParam and returns its Data on
    ''' success. A False result becomes a one-message error DataSet built from MSG_Error, and a
    ''' rejected connection returns Nothing.
    ''' </summary>
    Public Function Pedido_SugerirArticulos(ByVal pConexion As String,
                                            pParam As ParamFilter) As DataSet
        Dim vData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                If vTable.SugerirArticulos(pParam) Then
                    vData = vTable.Data
                Else
                    vData = GenereDSError(vTable.MSG_Error)
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Validates the caller's order lines against a per-item maximum for warehouse pBodega_Id. Data
    ''' is assigned pDatos before ValidarMaximoXArticulo and read back after it, so whatever that
    ''' method leaves in Data is what the caller receives.
    ''' </summary>
    Public Function Pedido_ValidarMaximoXArticulo(ByVal pConexion As String,
                                          ByVal pDatos As DataSet,
                                          pBodega_Id As Integer) As DataSet
        Dim vDs As New DataSet()
        Try
            If ValidarConexion(pConexion) Then
                Dim Transaccion As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                Transaccion.Data = pDatos
                ' Bodega_Cedi is the only Col field set here, so every other value the validation
                ' needs has to come from the rows in pDatos.
                Transaccion.Col.Bodega_Cedi = pBodega_Id
                If Transaccion.ValidarMaximoXArticulo() Then
                    vDs = Transaccion.Data
                Else
                    vDs = GenereDSError(Transaccion.MSG_Error)
                End If
            Else
                ' Unlike the three query methods above, this branch reports a rejected connection
                ' as an error DataSet instead of returning Nothing.
                vDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vDs
    End Function

    ''' <summary>
    ''' Applies the order lines in pDatos for warehouse pBodega_Id and reports only success or
    ''' failure. An empty string means Aplicar returned True. Any other text is the message from
    ''' TPedido, from the connection check or from an exception, so callers test for the empty
    ''' string.
    ''' </summary>
    Public Function Pedido_Aplicar(ByVal pConexion As String,
                                          ByVal pDatos As DataSet,
                                   pBodega_Id As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Transaccion As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                Transaccion.Data = pDatos
                Transaccion.Col.Bodega_Cedi = pBodega_Id
                If Not Transaccion.Aplicar Then
                    vMSG_Error = Transaccion.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function

    ''' <summary>
    ''' Cancels one order identified by company, branch, CEDI, warehouse and order id, and records
    ''' pUsuario_Id as Usuario_Anula. Data is not set, so Anular works only from the keys loaded
    ''' into Col.
    ''' </summary>
    Public Function Pedido_Anular(ByVal pConexion As String,
                                  pEmp_Id As Integer,
                                  pSuc_Id As Integer,
                                  pCedi_Id As Integer, pBodega_Id As Integer,
                                  pPedido_Id As Integer,
                                  pUsuario_Id As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Transaccion As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                With Transaccion.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .CEDI_Id = pCedi_Id
                    .Bodega_Cedi = pBodega_Id
                    .Pedido_Id = pPedido_Id
                    .Usuario_Anula = pUsuario_Id
                End With
                If Not Transaccion.Anular Then
                    vMSG_Error = Transaccion.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function
    ''' <summary>
    ''' Replaces _Errores with a new table of two untyped columns, Articulo and Descripcion_Error,
    ''' which discards any rows left from an earlier call on the same instance.
    ''' </summary>
    Private Sub ConstruirTableErrores()
        _Errores = New DataTable
        With _Errores
            .Columns.Add("Articulo")
            .Columns.Add("Descripcion_Error")
        End With
    End Sub
    ''' <summary>
    ''' Validates a bulk spreadsheet load (pDataTable) against Param and passes pTransito and
    ''' pComprometido to TPedido.ValidaExcelMasivo unchanged. On success the result holds exactly
    ''' one table. It holds the item errors, renamed to "Errores", when TPedido produced an "Error"
    ''' table, and otherwise the lines from "Detalle".
    ''' </summary>
    Public Function Pedido_Cedi_ValidaExcelMasivo(ByVal pConexion As String,
                                  Param As ParamFilter, pDataTable As DataTable, pTransito As Boolean, pComprometido As Boolean) As DataSet
        Dim vData As New DataSet

        Try
            ' Runs before the connection check, so _Errores is reset even when the connection is
            ' rejected.
            ConstruirTableErrores()
            If ValidarConexion(pConexion) Then
                Dim vTabla As New TPedido(_Transaccion.Conexion)

                ' A False result returns an error DataSet carrying vTabla.MSG_Error.
                If vTabla.ValidaExcelMasivo(Param, pDataTable, pTransito, pComprometido) Then
                    With vData
                        If vTabla.Data.Tables.Contains("Error") Then
                            ' A DataTable can belong to only one DataSet, so the table is copied
                            ' before being added to vData; adding the original would throw because
                            ' it still belongs to vTabla.Data.
                            .Tables.Add(vTabla.Data.Tables("Error").Copy)
                            ' vData starts empty, so the copied table always sits at index 0 and
                            ' can be renamed by position.
                            .Tables(0).TableName = "Errores"
                        Else
                            ' If Data has neither an "Error" nor a "Detalle" table,
                            ' Tables("Detalle") is Nothing and the Copy call throws. The Catch
                            ' then returns an error DataSet with that exception message.
                            .Tables.Add(vTabla.Data.Tables("Detalle").Copy)
                            .Tables(0).TableName = "Detalle"
                        End If
                    End With
                Else
                    vData = GenereDSError(vTabla.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function
    ''' <summary>
    ''' Returns an empty string on success, otherwise the message from Picking_Automatico, the
    ''' connection check or the exception.
    ''' </summary>
    Public Function Pedido_Cedi_Picking_Automatico(ByVal pConexion As String,
                                  pEmp_Id As Integer, pCedi_Id As Integer, pUsuario_Id As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New TPedido(_Transaccion.Conexion)

                ' Only the company and CEDI keys are placed in Col. The user id goes to
                ' Picking_Automatico as an argument instead of through the record.
                With vTabla.Col
                    .Emp_Id = pEmp_Id
                    .CEDI_Id = pCedi_Id
                End With
                If vTabla.Picking_Automatico(pUsuario_Id) = False Then
                    vMSG_Error = vTabla.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function

    ''' <summary>
    ''' Checks the lines in pDatos against CEDI availability. Unlike ValidarMaximoXArticulo, no
    ''' warehouse or other key is set on Col, so everything ValidarDisponibleCEDI reads must travel
    ''' in the DataSet.
    ''' </summary>
    Public Function Pedido_ValidarDisponibleCEDI(ByVal pConexion As String,
                                          ByVal pDatos As DataSet) As DataSet
        Dim vDs As New DataSet()
        Try
            If ValidarConexion(pConexion) Then
                Dim Transaccion As New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                Transaccion.Data = pDatos

                If Transaccion.ValidarDisponibleCEDI() Then
                    vDs = Transaccion.Data
                Else
                    vDs = GenereDSError(Transaccion.MSG_Error)
                End If
            Else
                vDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vDs
    End Function

#End Region
#Region "Despachos"
    ''' <summary>
    ''' Sets the print flag for one sub-order, keyed by company, branch, CEDI, order and sub-order.
    ''' ActualizarBanderaImpresion returns the message string itself, so its value is passed back
    ''' unchanged instead of being derived from a Boolean and MSG_Error.
    ''' </summary>
    Public Function Despacho_ActualizarBanderaImpresion(ByVal pConexion As String,
                                                        ByVal pEmp_id As Integer,
                                                        ByVal pSuc_id As Integer,
                                                        ByVal pCEDI_id As Integer,
                                                        ByVal pPedido As Integer,
                                                        ByVal pSubPedido As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim Transaccion As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With Transaccion
                    .Col.Emp_Id = pEmp_id
                    .Col.Suc_Id = pSuc_id
                    .Col.CEDI_Id = pCEDI_id
                    .Col.Pedido_Id = pPedido
                    .Col.SubPedido_Id = pSubPedido
                    vMSG_Error = .ActualizarBanderaImpresion
                End With
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function

    ''' <summary>
    ''' Lists the dispatches of one company, branch and CEDI in state pEstado. The state travels in
    ''' Col, while the date range goes to ObtenerDespachoXFechas as arguments. A failed connection
    ''' yields an error DataSet here rather than Nothing.
    ''' </summary>
    Public Function ObtenerDespachosXFechas(pConexion As String,
                                            pEmp_Id As Integer,
                                            pSuc_Id As Integer,
                                            pCEDI_id As Integer,
                                            pEstado As String,
                                            pFecha_Inicial As Date,
                                            pFecha_Final As Date) As DataSet
        Dim vData As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With vTabla.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Estado = pEstado
                    .CEDI_Id = pCEDI_id
                End With
                If vTabla.ObtenerDespachoXFechas(pFecha_Inicial, pFecha_Final) = True Then
                    vData = vTabla.Data
                Else
                    vData = GenereDSError(vTabla.MSG_Error)
                End If
            Else
                vData = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Saves a whole dispatch. The caller's TRegDespacho replaces Col and pDetalle becomes Data, so
    ''' Modify sees the header and the lines together. An empty return string means success.
    ''' </summary>
    Public Function Despacho_Update(ByVal pConexion As String,
                                  ByVal pDatos As TRegDespacho,
                                  ByVal pDetalle As DataSet) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                ' Col is replaced by the caller's record rather than filled field by field, so any
                ' field the caller left unset reaches Modify as it stands.
                vTable.Col = pDatos
                vTable.Data = pDetalle
                If Not vTable.Modify Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function


    ''' <summary>
    ''' Same flow as Despacho_Update, but goes through Modify_PickingWeb, which also receives
    ''' pPicking_Audita and the pEsAplicar flag, both forwarded unchanged.
    ''' </summary>
    Public Function Despacho_Update_PickingWeb(ByVal pConexion As String,
                                  ByVal pDatos As TRegDespacho,
                                  ByVal pDetalle As DataSet,
                                               pPicking_Audita As Integer, pEsAplicar As Boolean) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                vTable.Col = pDatos
                vTable.Data = pDetalle
                If Not vTable.Modify_PickingWeb(pPicking_Audita, pEsAplicar) Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function
    ''' <summary>
    ''' Updates one picked line from web picking. The dispatch key and the preparing user go into
    ''' Col. The counted quantity, item, detail id, audit value and pPicking_Cero go to the call as
    ''' arguments. pDatos is loaded into Data beforehand so the update can read it.
    ''' </summary>
    Public Function Actualizar_Detalle_Linea_PickingWeb(ByVal pConexion As String,
                                                        ByVal pEmp_Id As Integer,
                                                        ByVal pSuc_Id As Integer,
                                                        ByVal pCEDI_id As Integer,
                                                        ByVal pPedido_Id As Integer,
                                                        ByVal pSubPedido_Id As Integer,
                                                        ByVal pPicking_Audita As Integer,
                                                        ByVal pCantidad_Conteo As Double,
                                                        ByVal pArticulo_Id As String,
                                                        ByVal pDetalle_Id As Integer,
                                                        ByVal pPicking_Cero As Integer,
                                                        ByVal pDatos As DataSet,
                                                        ByVal pUsuarioId As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)

                With vTable.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .CEDI_Id = pCEDI_id
                    .Pedido_Id = pPedido_Id
                    .SubPedido_Id = pSubPedido_Id
                    ' pUsuarioId reaches TDespacho only through Usuario_Prepara, because this
                    ' method receives no TRegDespacho record.
                    .Usuario_Prepara = pUsuarioId
                End With

                vTable.Data = pDatos
                If Not vTable.Actualizar_Detalle_Linea_PickingWeb(pPicking_Audita, pCantidad_Conteo, pArticulo_Id, pDetalle_Id, pPicking_Cero) Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function

    ''' <summary>
    ''' Updates the lot breakdown of one item (pArticulo_Id) on a dispatch, taking the lot rows from
    ''' pDatos. It loads the same keys and user into Col as the picking-line update, and an empty
    ''' string means success.
    ''' </summary>
    Public Function Actualiza_Linea_Despacho_Detalle_Lote(ByVal pConexion As String,
                                                        ByVal pEmp_Id As Integer,
                                                        ByVal pSuc_Id As Integer,
                                                        ByVal pCEDI_id As Integer,
                                                        ByVal pPedido_Id As Integer,
                                                        ByVal pSubPedido_Id As Integer,
                                                        ByVal pArticulo_Id As String,
                                                        ByVal pDatos As DataSet,
                                                        ByVal pUsuarioId As Integer) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With vTable.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .CEDI_Id = pCEDI_id
                    .Pedido_Id = pPedido_Id
                    .SubPedido_Id = pSubPedido_Id
                    .Usuario_Prepara = pUsuarioId
                End With

                vTable.Data = pDatos
                If Not vTable.Actualiza_Linea_Despacho_Detalle_Lote(pArticulo_Id) Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function
    ''' <summary>
    ''' Saves dispatch lines captured on a handheld device. pDatos replaces Col and pDetalle becomes
    ''' Data before Actualizar_Detalle_HandHeld runs.
    ''' </summary>
    Public Function Despacho_Update_Detalle(ByVal pConexion As String,
                                  ByVal pDatos As TRegDespacho,
                                  ByVal pDetalle As DataSet) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                vTable.Col = pDatos
                vTable.Data = pDetalle
                If Not vTable.Actualizar_Detalle_HandHeld Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function
    ''' <summary>
    ''' Header-only counterpart of Despacho_Update_Detalle. Only Col is loaded and Data is left
    ''' unset, so Actualizar_Encabezado_HandHeld works from the TRegDespacho alone.
    ''' </summary>
    Public Function Despacho_Update_Encabezado(ByVal pConexion As String,
                                               ByVal pDatos As TRegDespacho) As String
        Dim vMSG_Error As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                vTable.Col = pDatos

                If Not vTable.Actualizar_Encabezado_HandHeld Then
                    vMSG_Error = vTable.MSG_Error
                End If
            Else
                vMSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG_Error
    End Function

    ''' <summary>
    ''' Returns a TRegDataSet instead of a DataSet: Datos is filled on success and msgError
    ''' otherwise, so callers check msgError instead of looking for an error table. vRes is created
    ''' up front, so the caller never receives Nothing.
    ''' </summary>
    Public Function Despacho_List(ByVal pConexion As String, pParam As ParamFilter) As TRegDataSet
        Dim vRes As New TRegDataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If vTable.List(pParam) Then
                    vRes.Datos = vTable.Data
                Else
                    vRes.msgError = vTable.MSG_Error
                End If

            Else
                vRes.msgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            vRes.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRes
    End Function

    ''' <summary>
    ''' Lists the dispatches of one company and CEDI whose state matches pEstados. The string goes
    ''' to Lista_X_Estados as received, so its accepted format is defined there.
    ''' </summary>
    Public Function Despacho_Lista_X_Estados(ByVal pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pEstados As String) As TRegDataSet
        Dim vRes As New TRegDataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                vTable.Col.Emp_Id = pEmp_id
                vTable.Col.CEDI_Id = pCedi_id

                If vTable.Lista_X_Estados(pEstados) Then
                    vRes.Datos = vTable.Data
                Else
                    vRes.msgError = vTable.MSG_Error
                End If

            Else
                vRes.msgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            vRes.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRes
    End Function


    ''' <summary>
    ''' Adds a user filter to the state list. pTerminados defaults to False and pParam to Nothing,
    ''' and both are forwarded as received, so Lista_X_Usuario_Estados gets Nothing for the filter
    ''' whenever the caller omits it.
    ''' </summary>
    Public Function Despacho_Lista_X_Usuario_Estados(ByVal pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pUsuario_Id As Integer, pEstados As String, Optional pTerminados As Boolean = False, Optional pParam As ParamFilter = Nothing) As TRegDataSet
        Dim vRes As New TRegDataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim vTable As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                vTable.Col.Emp_Id = pEmp_id
                vTable.Col.CEDI_Id = pCedi_id

                If vTable.Lista_X_Usuario_Estados(pEstados, pUsuario_Id, pTerminados, pParam) Then
                    vRes.Datos = vTable.Data
                Else
                    vRes.msgError = vTable.MSG_Error
                End If

            Else
                vRes.msgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            vRes.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRes
    End Function

    ''' <summary>
    ''' Loads one dispatch by its full key. Only an exception produces an error DataSet. When
    ''' ListKey returns False or the connection is rejected, the method returns the empty DataSet
    ''' created at the start, with no tables and no message.
    ''' </summary>
    Public Function Despacho_ListKey(ByVal pConexion As String,
                                      pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pPedido_id As Integer, pSubpedido As Integer) As DataSet
        Dim vRes As New DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New CentroDistribucion.TDespacho(_Transaccion.Conexion)

                With vTabla.Col
                    .Emp_Id = pEmp_id
                    .CEDI_Id = pCedi_id
                    .Suc_Id = pSuc_id
                    .Pedido_Id = pPedido_id
                    .SubPedido_Id = pSubpedido
                End With

                If vTabla.ListKey() Then
                    vRes = vTabla.Data
                End If
            End If
        Catch ex As Exception
            vRes = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRes
    End Function


    ''' <summary>
    ''' Uses the same key and the same return rules as Despacho_ListKey, but reads the dispatched
    ''' lots through Listar_DetalleLotes_Despachados.
    ''' </summary>
    Public Function Despacho_Lotes(ByVal pConexion As String,
                                      pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pPedido_id As Integer, pSubpedido As Integer) As DataSet
        Dim vRes As New DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New CentroDistribucion.TDespacho(_Transaccion.Conexion)

                With vTabla.Col
                    .Emp_Id = pEmp_id
                    .CEDI_Id = pCedi_id
                    .Suc_Id = pSuc_id
                    .Pedido_Id = pPedido_id
                    .SubPedido_Id = pSubpedido
                End With

                If vTabla.Listar_DetalleLotes_Despachados() Then
                    vRes = vTabla.Data
                End If
            End If
        Catch ex As Exception
            vRes = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vRes
    End Function

    ''' <summary>
    ''' Loads the audit view of one dispatch by its full key. vData starts as Nothing, so a False
    ''' result or a rejected connection returns Nothing, while an exception returns an error
    ''' DataSet.
    ''' </summary>
    Public Function Despacho_ListKey_Auditoria(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                    ByVal pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer,
                                    pSubPedido_Id As Integer) As DataSet
        Dim vData As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With vTabla.Col
                    .Emp_Id = pEmp_Id
                    .CEDI_Id = pCedi_Id
                    .Suc_Id = pSuc_Id
                    .Pedido_Id = pPedido_Id
                    .SubPedido_Id = pSubPedido_Id
                End With

                If vTabla.ListKey_Auditoria Then
                    vData = vTabla.Data
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Web-picking audit view. Besides the dispatch key it also passes the warehouse in
    ''' Bodega_CEDI. As in Despacho_ListKey_Auditoria, Nothing comes back on a False result or a
    ''' rejected connection.
    ''' </summary>
    Public Function Despacho_ListKey_Auditoria_PickingWeb(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                    ByVal pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer,
                                    pSubPedido_Id As Integer,
                                                          pBodega_CEDI As Integer) As DataSet
        Dim vData As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With vTabla.Col
                    .Emp_Id = pEmp_Id
                    .CEDI_Id = pCedi_Id
                    .Suc_Id = pSuc_Id
                    .Pedido_Id = pPedido_Id
                    .SubPedido_Id = pSubPedido_Id
                    .Bodega_CEDI = pBodega_CEDI
                End With

                If vTabla.ListKey_Auditoria_PickingWeb Then
                    vData = vTabla.Data
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

    ''' <summary>
    ''' Handheld audit view that uses the same key, return and error rules as
    ''' Despacho_ListKey_Auditoria, but calls ListKey_Auditoria_HandHeld.
    ''' </summary>
    Public Function Despacho_ListKey_Auditoria_HandHeld(ByVal pConexion As String, ByVal pEmp_Id As Integer,
                                    ByVal pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer,
                                    pSubPedido_Id As Integer) As DataSet
        Dim vData As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim vTabla As New CentroDistribucion.TDespacho(_Transaccion.Conexion)
                With vTabla.Col
                    .Emp_Id = pEmp_Id
                    .CEDI_Id = pCedi_Id
                    .Suc_Id = pSuc_Id
                    .Pedido_Id = pPedido_Id
                    .SubPedido_Id = pSubPedido_Id
                End With

                If vTabla.ListKey_Auditoria_HandHeld Then
                    vData = vTabla.Data
                End If
            End If
        Catch ex As Exception
            vData = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vData
    End Function

#End Region


End Class
