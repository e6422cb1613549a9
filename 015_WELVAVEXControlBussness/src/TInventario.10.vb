' Exposes the inventory-count, count-category and order operations as methods that each follow one
' pattern. Each method checks the connection string with ValidarConexion, creates a new entity
' (TConteoProductoDistribucion, TCategoriaConteo, TPedido or TDespacho) on the shared
' _Transaccion.Conexion, loads the inputs onto the entity's Col, ColDetalle or Data, calls one
' operation, and turns the outcome into a return value. String methods return an empty string on
' success and a message on failure. DataSet methods return the entity's Data or an error DataSet
' from GenereDSError. Record, Boolean and Integer methods fall back to Nothing, False or 0.
' Exceptions are caught, and the Finally block closes the connection on every path.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Inventario

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Conteo por distribucion"

    ''' <summary>
    ''' Both the detail record and the lot DataSet are placed on the entity before
    ''' ModificaDetalle_Web runs with the user id. The result is an empty string on success, the
    ''' entity's MSG_Error when the call returns False, a fixed text for a rejected connection, or
    ''' the exception message. Callers must treat any non-empty result as an error.
    ''' </summary>
    Public Function ConteoProductosDistribucion_ModificaDetalle_Web(pConexion As String, pDatos As TRegSubConteoDetalle, pDatosLote As DataSet,
    pUsuarioId As Integer) As String
        Dim ErrorCatch As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                ' A new entity is built for each call on the connection held by _Transaccion, so
                ' no entity state carries over from one public method to the next.
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .ColDetalle = pDatos
                    .Data = pDatosLote
                    If Not .ModificaDetalle_Web(pUsuarioId) Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            ' This runs on every path, including a rejected connection and a caught exception, so
            ' each method ends by closing the shared connection.
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' This has the same shape and return convention as
    ''' ConteoProductosDistribucion_ModificaDetalle_Web. The only difference is the entity
    ''' operation, SubConteo_ActualizaDetalle_LoteTF, which also needs both ColDetalle and the lot
    ''' DataSet assigned before it is called.
    ''' </summary>
    Public Function ConteoProductosDistribucion_ActualizaDetalle_LoteTF(pConexion As String, pDatos As TRegSubConteoDetalle, pDatosLote As DataSet,
    pUsuarioId As Integer) As String
        Dim ErrorCatch As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .ColDetalle = pDatos
                    .Data = pDatosLote
                    If Not .SubConteo_ActualizaDetalle_LoteTF(pUsuarioId) Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Only the detail record is assigned here; unlike the two methods above, no lot DataSet is set
    ''' on Data before Modify_Detail_Mas_Uno is called.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Modify_Detail_Mas_Uno(pConexion As String, pDatos As TRegSubConteoDetalle) As String
        Dim ErrorCatch As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .ColDetalle = pDatos
                    If Not .Modify_Detail_Mas_Uno Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Returns the number produced by SubConteo_X_Usuario. A rejected connection and any exception
    ''' both yield 0, so a caller cannot tell a real 0 from a failure, and no message is available.
    ''' </summary>
    Public Function ConteoProductosDistribucion_SubConteo_X_Usuario(pConexion As String, pEmpId As Integer, pSucId As Integer,
    pBodegaId As Integer, pTipo As Integer, pConteoId As Integer, pUsuario As Integer) As Integer
        Dim Sub_conteo_actual As Integer = 0

        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    ' These keys go on Col, not ColDetalle as in the scan methods.
                    ' SubConteo_X_Usuario takes no arguments, so these six assignments are its
                    ' only inputs.
                    .Col.Emp_id = pEmpId
                    .Col.Suc_id = pSucId
                    .Col.Bodega_id = pBodegaId
                    .Col.Tipo = pTipo
                    .Col.Usuario = pUsuario
                    .Col.Conteo_id = pConteoId
                    Sub_conteo_actual = .SubConteo_X_Usuario()
                End With
            Else
                Sub_conteo_actual = 0
            End If
        Catch ex As Exception
            Sub_conteo_actual = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Sub_conteo_actual
    End Function

#End Region

    ''' <summary>
    ''' Company and branch travel on Col, while the state and the date range are passed as arguments
    ''' to ListaXFechas.
    ''' </summary>
    Public Function Categoria_Conteo_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer,
    pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet

        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                With New TCategoriaConteo(_Transaccion.Conexion)
                    .Col.Emp_id = pEmpId
                    .Col.Suc_id = pSucId

                    ' When ListaXFechas returns False, ds is an error DataSet built from
                    ' MSG_Error, as for an invalid connection or an exception.
                    If .ListaXFechas(pEstado, pFechaDesde, pFechaHasta) Then
                        ds = .Data
                    Else
                        ds = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' On success, returns the entity's Col after ListKey has run, with pDatos supplying the key.
    ''' It returns Nothing when ListKey returns False, when the connection is rejected, or on an
    ''' exception. No error text is passed back in any of these cases.
    ''' </summary>
    Public Function Categoria_Conteo_ListKey(pConexion As String, pDatos As TRegCategoriaConteo) As TRegCategoriaConteo
        Dim Col As TRegCategoriaConteo = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                With New TCategoriaConteo(_Transaccion.Conexion)
                    .Col = pDatos
                    If .ListKey() = True Then
                        Col = .Col
                    End If
                End With
            Else
                Col = Nothing
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Col
    End Function

    ''' <summary>
    ''' Builds the lookup key on ColDetalle from five ids and the article code. It returns that
    ''' record once Scaneo reports True. There is no Else for a rejected connection, so ColDes stays
    ''' Nothing there, the same as for a failed scan or an exception.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Scaneo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer,
                             pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pArt_id As String) As TRegSubConteoDetalle
        Dim ColDes As TRegSubConteoDetalle = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .ColDetalle.Emp_id = pEmp_id
                    .ColDetalle.Suc_id = pSuc_id
                    .ColDetalle.Bodega_id = pBodega_id
                    .ColDetalle.Tipo = pTipo
                    .ColDetalle.Conteo_id = pConteo_id
                    .ColDetalle.Articulo_id = pArt_id

                    If .Scaneo() = True Then
                        ColDes = .ColDetalle
                    End If
                End With
            End If
        Catch ex As Exception
            ColDes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ColDes
    End Function

    ''' <summary>
    ''' The whole DataSet is handed to Aplicar. The True branch is empty, so success leaves the
    ''' empty string and only a failure writes MSG_Error.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Aplicar(pConexion As String, pDatos As DataSet) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .Data = pDatos
                    If .Aplicar Then
                    Else
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexion invalida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Unlike the update methods, success does not return an empty string. It returns "ID:"
    ''' followed by Categoria_Conteo_id read from Col after Insert, for example "ID:42" for id 42.
    ''' Callers can tell success from an error message by the "ID:" prefix.
    ''' </summary>
    Public Function Categoria_Conteo_Insert(pConexion As String, pDatos As TRegCategoriaConteo) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TCategoriaConteo(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Insert Then
                        ErrorCatch = .MSG_Error
                    Else
                        ErrorCatch = "ID:" & .Col.Categoria_Conteo_id
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Success returns an empty string, not an "ID:" value as Categoria_Conteo_Insert does.
    ''' </summary>
    Public Function Categoria_Conteo_Update(pConexion As String, pDatos As TRegCategoriaConteo) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TCategoriaConteo(_Transaccion.Conexion)
                    .Col = pDatos
                    If Not .Modify Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Same as ConteoProductosDistribucion_Scaneo, but SubConteo_id is also placed on the key and
    ''' Scaneo_SubConteo is called instead of Scaneo. A rejected connection again leaves the result
    ''' Nothing.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Scaneo_SubConteo(pConexion As String, pEmp_id As Integer, pSuc_id As Integer,
                             pBodega_id As Integer, pTipo As Integer, pConteo_id As Integer, pSubConteo_id As Integer, pArt_id As String) As TRegSubConteoDetalle
        Dim ColDes As TRegSubConteoDetalle = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                With New TConteoProductoDistribucion(_Transaccion.Conexion)
                    .ColDetalle.Emp_id = pEmp_id
                    .ColDetalle.Suc_id = pSuc_id
                    .ColDetalle.Bodega_id = pBodega_id
                    .ColDetalle.Tipo = pTipo
                    .ColDetalle.Conteo_id = pConteo_id
                    .ColDetalle.SubConteo_id = pSubConteo_id
                    .ColDetalle.Articulo_id = pArt_id

                    If .Scaneo_SubConteo() = True Then
                        ColDes = .ColDetalle
                    End If
                End With
            End If
        Catch ex As Exception
            ColDes = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ColDes
    End Function

#Region "Pedido"

    ''' <summary>
    ''' The order header record is assigned whole as Col and supplies whatever keys
    ''' Detalle_Lista_Entrada_Inventario needs. A failure yields an error DataSet rather than
    ''' Nothing.
    ''' </summary>
    Public Function Pedido_Detalle_Lista_Entrada_Inventario(pConexion As String, pDatos As TRegPedidoEncabezado) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    .Col = pDatos
                    If .Detalle_Lista_Entrada_Inventario Then
                        ds = .Data
                    Else
                        ds = GenereDSError(.MSG_Error)
                    End If
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    '-------------------------------------------------------------------------------
    'Consulta de pedidos por Picking / CEDI
    Public Function Pedido_Consultar_X_CEDI(pConexion As String, pParam As ParamFilter) As DataSet
        ' The filter goes straight to ConsultarPedidos_X_CEDI. Because the connection check has no
        ' Else, a rejected connection returns Nothing rather than an error DataSet, so callers
        ' must handle both.
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    If .ConsultarPedidos_X_CEDI(pParam) Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    '-------------------------------------------------------------------------------
    'Asignar usuario y contraseña de preparador
    Public Function Asignar_Preparador(pConexion As String, pParam As ParamFilter, pUsuario As String, pContraseña As String) As String
        ' The preparer's user name and password are passed to the entity as arguments together
        ' with the filter. Nothing is placed on Col beforehand.
        Dim ErrorCatch As String = ""

        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    If Not .Asignar_Preparador(pParam, pUsuario, pContraseña) Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' The order arrives as a DataSet on Data. On success it returns "ID:" followed by Pedido_Id
    ''' read from Col after Insert, for example "ID:1005", rather than an empty string.
    ''' </summary>
    Public Function Pedido_Insert(pConexion As String, pDatos As DataSet) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    .Data = pDatos
                    If Not .Insert Then
                        ErrorCatch = .MSG_Error
                    Else
                        ErrorCatch = "ID:" & .Col.Pedido_Id
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ErrorCatch
    End Function

    ''' <summary>
    ''' The full order DataSet is assigned before Modify. Success returns an empty string.
    ''' </summary>
    Public Function Pedido_Update(pConexion As String, pDatos As DataSet) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    .Data = pDatos
                    If Not .Modify Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Company, branch and order id together form the key that Remove works on. They are the only
    ''' inputs set before the call.
    ''' </summary>
    Public Function Pedido_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Pedido_Id = pPedido_Id
                    If Not .Remove Then
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Loads one order by the same three-part key used by Pedido_Delete. A rejected connection
    ''' returns an error DataSet here, unlike Pedido_Consultar_X_CEDI.
    ''' </summary>
    Public Function Pedido_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Pedido_Id = pPedido_Id
                    If .ListKey() Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' The pre-invoice number goes into Col.PreFactura in place of Pedido_Id, so ListPreFactura
    ''' looks orders up by company, branch and pre-invoice.
    ''' </summary>
    Public Function Pedido_ListPreFactura(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.PreFactura = pPrefactura_id
                    If .ListPreFactura() Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    Public Function Pedido_List(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    If .List(pParam) Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Company and distribution center go on Col, while the date range and client id are passed to
    ''' ListaPedidosPendientes as arguments.
    ''' </summary>
    Public Function Pedido_ListaPendientes(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer,
                                           pFecha_Desde As Date, pFecha_Hasta As Date, pCliente_id As Integer) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.CEDI_Id = pCedi_Id
                    If .ListaPedidosPendientes(pFecha_Desde, pFecha_Hasta, pCliente_id) Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            Else
                ds = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' The key also includes SubPedido_Id. A rejected connection has no Else branch, so the method
    ''' returns Nothing instead of an error DataSet.
    ''' </summary>
    Public Function ReimpresionPicking(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If (ValidarConexion(pConexion)) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Pedido_Id = pPedido_Id
                    .Col.SubPedido_Id = pSubPedido_Id
                    If .ReimpresionPicking() Then
                        ds = .Data
                    Else
                        ds = GenereDSError(.MSG_Error)
                    End If
                End With
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Dispatch happens in a fixed order: the order is loaded with ListKey, its state is checked,
    ''' the transport flag and preparing user are set, and only then does Despacho_PickingList run.
    ''' </summary>
    Public Function Pedido_Despacho_PickingList(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pTransporte As Boolean, pUsuario_Id As Integer) As DataSet
        Dim ds As DataSet = Nothing

        Try
            If (ValidarConexion(pConexion)) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Pedido_Id = pPedido_Id
                    If .ListKey() Then
                        ' Only an order in state "AP" proceeds. Any other state returns an error
                        ' DataSet saying picking was already done. When ListKey itself returns
                        ' False, no branch sets ds, so the result is Nothing with no message.
                        If .Col.Estado = "AP" Then
                            ' These two values are assigned only after ListKey has loaded the
                            ' order and the state check has passed.
                            .Col.Transporte = pTransporte
                            .Col.Usuario_Prepara = pUsuario_Id
                            If .Despacho_PickingList() Then
                                ds = .Data
                            Else
                                ds = GenereDSError(.MSG_Error)
                            End If
                        Else
                            ds = GenereDSError("Al pedido se le hizo picking previamente.")
                        End If
                    End If
                End With
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Returns the Boolean from GenerarPickingListAuto. A rejected connection or an exception also
    ''' gives False, and no error text reaches the caller in any case.
    ''' </summary>
    Public Function GenerarPickingListAuto(pConexion As String, pEmp_Id As Integer, pCEDI_Id As Integer, pUsuario_Id As Integer) As Boolean
        Dim result As Boolean = False

        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.CEDI_Id = pCEDI_Id
                    .Col.Usuario_Aplica = pUsuario_Id
                    result = .GenerarPickingListAuto()
                End With
            End If
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    Public Function Pedido_NoDespachar(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer,
                                       pUsuario_id As Integer) As String
        Dim ErrorCatch As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                ' The dispatch entity is created before the order lookup and shares the same
                ' connection as the TPedido entity below.
                Dim clase As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)

                With New WELVAVEX.Inventario.TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Pedido_Id = pPedido_Id
                    If .ListKey() Then
                        clase.Col.Emp_Id = pEmp_Id
                        ' The distribution center is not a parameter; it comes from the order
                        ' loaded by ListKey, so the order must be found first. When ListKey
                        ' returns False, NoDespacharPedido is never called and the order
                        ' entity's MSG_Error is returned.
                        clase.Col.CEDI_Id = .Col.CEDI_Id
                        clase.Col.Suc_Id = pSuc_Id
                        clase.Col.Pedido_Id = pPedido_Id
                        ' NoDespacharPedido receives the user id as an argument. On failure, the
                        ' message comes from the dispatch entity's MSG_Error, not the order's.
                        If Not clase.NoDespacharPedido(pUsuario_id) Then
                            ErrorCatch = clase.MSG_Error
                        End If
                    Else
                        ErrorCatch = .MSG_Error
                    End If
                End With
            Else
                ErrorCatch = "Conexión inválida!"
            End If
        Catch ex As Exception
            ErrorCatch = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ErrorCatch
    End Function

    ''' <summary>
    ''' Passes the filter straight to ConsultarArticuloEnCedi. A rejected connection returns Nothing
    ''' rather than an error DataSet.
    ''' </summary>
    Public Function Pedido_ArticuloEnCEDI(pConexion As String, pParam As ParamFilter) As DataSet
        Dim ds As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                With New TPedido(_Transaccion.Conexion)
                    If .ConsultarArticuloEnCedi(pParam) Then ds = .Data Else ds = GenereDSError(.MSG_Error)
                End With
            End If
        Catch ex As Exception
            ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return ds
    End Function

    ''' <summary>
    ''' Whatever record Pedido_Articulo_Scaneo returns is passed back unchanged. A rejected
    ''' connection or an exception yields Nothing.
    ''' </summary>
    Public Function Pedido_Articulo_Scaneo(pConexion As String, pParam As ParamFilter) As TRegOrdenDetalle
        Dim Col As TRegOrdenDetalle = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                With New TPedido(_Transaccion.Conexion)
                    Col = .Pedido_Articulo_Scaneo(pParam)
                End With
            End If
        Catch ex As Exception
            Col = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return Col

    End Function

    ''' <summary>
    ''' The Boolean mirrors Actualizar_Existencia_Cedi. A rejected connection and an exception also
    ''' give False, with no message to tell the cases apart.
    ''' </summary>
    Public Function Pedido_Cedi_Existencia(pConexion As String, pParam As ParamFilter) As Boolean
        Dim resultado As Boolean = False
        Try

            If (ValidarConexion(pConexion)) Then
                With New TPedido(_Transaccion.Conexion)
                    If .Actualizar_Existencia_Cedi(pParam) Then
                        resultado = True
                    Else
                        resultado = False
                    End If
                End With
            End If
        Catch ex As Exception
            resultado = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' The warehouse parameter is stored in Col.Bodega_Cedi, and the article code is passed to
    ''' Consultar_Existencia_CEDI. A rejected connection or an exception returns 0, which looks the
    ''' same as a real zero quantity.
    ''' </summary>
    Public Function Pedido_Existencia_CEDI(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pArticulo_Id As String) As Integer
        Dim valor As Integer = 0
        Try
            If (ValidarConexion(pConexion)) Then
                With New TPedido(_Transaccion.Conexion)
                    .Col.Emp_Id = pEmp_Id
                    .Col.Suc_Id = pSuc_Id
                    .Col.Bodega_Cedi = pBodega_Id
                    valor = .Consultar_Existencia_CEDI(pArticulo_Id)
                End With
            Else
                valor = 0
            End If
        Catch ex As Exception
            valor = 0
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return valor
    End Function

#End Region

End Class
