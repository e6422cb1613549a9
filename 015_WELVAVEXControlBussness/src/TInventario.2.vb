' Exposes inventory movement and adjustment operations as functions that each take a connection
' string and return a string, a DataSet, a DataTable or a typed list. Every method calls
' ValidarConexion first and only then builds a TMovimiento, TAjuste or TMov_Inventario_Detalle
' over the shared _Transaccion.Conexion. It loads key values into the entity's Col or a whole
' DataSet into its Data, calls a single operation, and turns the outcome into that method's return
' convention. Every method closes _Transaccion.Conexion in a Finally block, so nothing stays open
' between calls. The conventions differ per method, so each caller must check the form of failure
' its method uses.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario

Partial Public Class TInventario

    Inherits TControlBusiness

#Region "Movimientos"

    ''' <summary>
    ''' Saves changes to a movement: the caller's DataSet becomes the entity's Data and Modify
    ''' persists it. The result is an empty string on success, otherwise the entity's MSG_Error, the
    ''' invalid-connection text or an exception message, so callers test for an empty string rather
    ''' than a boolean.
    ''' </summary>
    Public Function Movimiento_Update(pConexion As String, pDatos As DataSet) As String
        Movimiento_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                ' The entity is built only after ValidarConexion returns True, so it always
                ' receives the connection in the state that call left it; every TMovimiento in
                ' this file is created with the True flag.
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Data = pDatos
                If Not mMovimiento.Modify() Then
                    Movimiento_Update = mMovimiento.MSG_Error
                End If
            Else
                Movimiento_Update = "Conexión inválida!"
            End If
        Catch ex As Exception
            Movimiento_Update = ex.Message
        Finally
            ' Finally runs after success, failure and exception alike, including the
            ' invalid-connection branch, so the shared connection is closed at the end of every
            ' call and no open connection carries over to the next one.
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one movement identified by company, branch, warehouse and movement id. Remove takes
    ''' no arguments, so its key can only come from the four Col fields set just before it.
    ''' </summary>
    Public Function Movimiento_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer) As String
        Movimiento_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                mMovimiento.Col.Suc_Id = pSuc_Id
                mMovimiento.Col.Bodega_Id = pBodega_Id
                mMovimiento.Col.Mov_Id = pMov_Id
                If Not mMovimiento.Remove() Then
                    Movimiento_Delete = mMovimiento.MSG_Error
                End If
            Else
                Movimiento_Delete = "Conexión inválida!"
            End If
        Catch ex As Exception
            Movimiento_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads one movement by key. An invalid connection or a False from ListKey leaves the result
    ''' as Nothing, while an exception yields the error DataSet from GenereDSError, so callers must
    ''' handle both a missing result and an error-shaped one.
    ''' </summary>
    Public Function Movimiento_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet
        Movimiento_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                mMovimiento.Col.Suc_Id = pSuc_Id
                mMovimiento.Col.Bodega_Id = pBodega_Id
                mMovimiento.Col.Mov_Id = pMov_Id
                ' The adjustment type is part of this lookup, unlike Movimiento_Delete, which
                ' identifies a movement without it.
                mMovimiento.Col.Tipo_Ajuste = pTipo
                If mMovimiento.ListKey() Then
                    Movimiento_ListKey = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ListKey = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Loads a movement on the receiving side: the destination branch and warehouse go into Col,
    ''' while the origin pair is passed as arguments to ListKeyRecepcion. Failures follow the same
    ''' Nothing or error-DataSet split as Movimiento_ListKey.
    ''' </summary>
    Public Function Movimiento_ListKeyRecepcion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pMov_Id As Integer, pSuc_Origen As Integer, pBodega_Origen As Integer) As DataSet
        Movimiento_ListKeyRecepcion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                mMovimiento.Col.Suc_Id = pSuc_Id
                mMovimiento.Col.Bodega_Id = pBodega_Id
                mMovimiento.Col.Mov_Id = pMov_Id
                If mMovimiento.ListKeyRecepcion(pSuc_Origen, pBodega_Origen) Then
                    Movimiento_ListKeyRecepcion = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ListKeyRecepcion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    Public Function Movimiento_Listar_DetalleLotes_Enviados(pConexion As String, pEmp_Id As Integer, pMov_Id As Integer, pSuc_Origen As Integer, pBodega_Origen As Integer) As DataSet
        ' The result starts as an empty DataSet rather than Nothing, so an invalid connection or a
        ' False from the listing gives the caller an empty DataSet instead of a null reference.
        Movimiento_Listar_DetalleLotes_Enviados = New DataSet
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                ' The origin branch and warehouse are written into the Col key fields, so the
                ' lookup is keyed on the sending side; for example, pSuc_Origen 3 and
                ' pBodega_Origen 7 search with Suc_Id 3 and Bodega_Id 7.
                mMovimiento.Col.Suc_Id = pSuc_Origen
                mMovimiento.Col.Bodega_Id = pBodega_Origen
                mMovimiento.Col.Mov_Id = pMov_Id
                If mMovimiento.Listar_DetalleLotes_Enviados() Then
                    Movimiento_Listar_DetalleLotes_Enviados = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_Listar_DetalleLotes_Enviados = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Lists movements by a ParamFilter and reports every failure as an error DataSet. A False from
    ''' List, an invalid connection and an exception all go through GenereDSError, so this method
    ''' never returns Nothing.
    ''' </summary>
    Public Function Movimiento_List(pConexion As String, pParam As ParamFilter) As DataSet
        Movimiento_List = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                If mMovimiento.List(pParam) Then
                    Movimiento_List = mMovimiento.Data
                Else
                    Movimiento_List = GenereDSError(mMovimiento.MSG_Error)
                End If
            Else
                Movimiento_List = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Movimiento_List = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns the lot stock DataTable straight from TMovimiento. No result is assigned before the
    ''' Try, so on an invalid connection or an exception the function ends without a Return and
    ''' yields Nothing, and the exception text is discarded.
    ''' </summary>
    Public Function detalleExistenciasLotes(pConexion As String, pEmp_Id As Integer,
                                           pArticulo_Id As String,
                                           pSucursal_Id As Integer,
                                           pBodega_Id As Integer) As DataTable
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                ' The return value is evaluated before Finally closes the connection, so the query
                ' runs while the connection is still open.
                Return mMovimiento.detalleExistenciasLotes(pEmp_Id, pArticulo_Id, pSucursal_Id, pBodega_Id)
            End If
        Catch ex As Exception

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as detalleExistenciasLotes, with a movement id added to the lookup;
    ''' an invalid connection or any exception yields Nothing.
    ''' </summary>
    Public Function detalleMovimientosLotes(pConexion As String, pEmp_Id As Integer,
                                           pArticulo_Id As String,
                                           pSucursal_Id As Integer,
                                           pBodega_Id As Integer,
                                           pMov_Id As Integer) As DataTable
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                Return mMovimiento.detalleMovimientosLotes(pEmp_Id, pArticulo_Id, pSucursal_Id, pBodega_Id, pMov_Id)
            End If
        Catch ex As Exception

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern again, with pBoleta_Id in place of the movement id; Nothing comes
    ''' back on an invalid connection or an exception.
    ''' </summary>
    Public Function detalleComprasLotes(pConexion As String, pEmp_Id As Integer,
                                           pArticulo_Id As String,
                                           pSucursal_Id As Integer,
                                           pBodega_Id As Integer,
                                           pBoleta_Id As Integer) As DataTable
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                Return mMovimiento.detalleComprasLotes(pEmp_Id, pArticulo_Id, pSucursal_Id, pBodega_Id, pBoleta_Id)
            End If
        Catch ex As Exception

        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Lists movements in a date range for one company and branch. No warehouse is set on Col;
    ''' status and adjustment type go into Col, and the two dates are passed as arguments. A False
    ''' result, an invalid connection and an exception each come back as an error DataSet.
    ''' </summary>
    Public Function Movimiento_ListaXFechas(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet
        Movimiento_ListaXFechas = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmpId
                mMovimiento.Col.Suc_Id = pSucId

                mMovimiento.Col.Estado = pEstado
                mMovimiento.Col.Tipo_Ajuste = pTipo
                If mMovimiento.ListaXFechas(pFechaDesde, pFechaHasta) Then
                    Movimiento_ListaXFechas = mMovimiento.Data
                Else
                    Movimiento_ListaXFechas = GenereDSError(mMovimiento.MSG_Error)
                End If
            Else
                Movimiento_ListaXFechas = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Movimiento_ListaXFechas = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Receiving-side counterpart of Movimiento_ListaXFechas, with the same inputs and the same
    ''' error handling; only the TMovimiento call differs.
    ''' </summary>
    Public Function Movimiento_ListaXFechasRecepcion(pConexion As String, pEmpId As Integer, pSucId As Integer, pTipo As Integer, pEstado As String, pFechaDesde As Date, pFechaHasta As Date) As DataSet
        Movimiento_ListaXFechasRecepcion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmpId
                mMovimiento.Col.Suc_Id = pSucId

                mMovimiento.Col.Estado = pEstado
                mMovimiento.Col.Tipo_Ajuste = pTipo
                If mMovimiento.ListaXFechasRecepcion(pFechaDesde, pFechaHasta) Then
                    Movimiento_ListaXFechasRecepcion = mMovimiento.Data
                Else
                    Movimiento_ListaXFechasRecepcion = GenereDSError(mMovimiento.MSG_Error)
                End If
            Else
                Movimiento_ListaXFechasRecepcion = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Movimiento_ListaXFechasRecepcion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Applies a movement supplied whole as a DataSet. It uses the same empty-string-on-success
    ''' convention as Movimiento_Update.
    ''' </summary>
    Public Function Movimiento_Aplicar(pConexion As String, pMov As DataSet) As String
        Movimiento_Aplicar = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Data = pMov
                If Not mMovimiento.Aplicar Then
                    Movimiento_Aplicar = mMovimiento.MSG_Error
                End If
            Else
                Movimiento_Aplicar = "Conexión inválida!"
            End If
        Catch ex As Exception
            Movimiento_Aplicar = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Records the reception of a movement passed as a DataSet. It returns an empty string on
    ''' success and the message text otherwise.
    ''' </summary>
    Public Function Movimiento_Recibir(pConexion As String, pMov As DataSet) As String
        Movimiento_Recibir = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Data = pMov
                If Not mMovimiento.Recibir Then
                    Movimiento_Recibir = mMovimiento.MSG_Error
                End If
            Else
                Movimiento_Recibir = "Conexión inválida!"
            End If
        Catch ex As Exception
            Movimiento_Recibir = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Runs a movement query by ParamFilter. A False result or an invalid connection leaves
    ''' Nothing; only an exception produces an error DataSet.
    ''' </summary>
    Public Function Movimiento_ConsultaMovimientos(pConexion As String, pParam As ParamFilter) As DataSet
        Movimiento_ConsultaMovimientos = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                If mMovimiento.ConsultaMovimientos(pParam) Then
                    Movimiento_ConsultaMovimientos = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ConsultaMovimientos = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Traceability query with the same result rules as Movimiento_ConsultaMovimientos: Nothing for
    ''' a False result or an invalid connection, and an error DataSet only after an exception.
    ''' </summary>
    Public Function Movimiento_ConsultaTrazabilidad(pConexion As String, pParam As ParamFilter) As DataSet
        Movimiento_ConsultaTrazabilidad = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                If mMovimiento.ConsultaTrazabilidad(pParam) Then
                    Movimiento_ConsultaTrazabilidad = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ConsultaTrazabilidad = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Availability check by ParamFilter. Like Movimiento_List, it turns every failure path into an
    ''' error DataSet instead of Nothing.
    ''' </summary>
    Public Function Movimiento_Verifica_Disponibles(pConexion As String, pParam As ParamFilter) As DataSet
        Movimiento_Verifica_Disponibles = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                If mMovimiento.VerificarDisponible(pParam) Then
                    Movimiento_Verifica_Disponibles = mMovimiento.Data
                Else
                    Movimiento_Verifica_Disponibles = GenereDSError(mMovimiento.MSG_Error)
                End If
            Else
                Movimiento_Verifica_Disponibles = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Movimiento_Verifica_Disponibles = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns an order's movements as typed records, in one of three shapes. On success it returns
    ''' the entity's ColsList; on a failed lookup or an invalid connection, a one-item list whose
    ''' only record carries MsgError; after an exception, Nothing. Callers check for Nothing first,
    ''' then for a single record with MsgError set.
    ''' </summary>
    Public Function Lista_Movimiento_Orden_SubOrden(pConexion As String, pEmpresa As Integer, pCallCenter As Integer,
                                              pOrden_Id As Long) As List(Of TRegMovimiento)

        ' The list is created up front so the two error branches can add their single error record
        ' to it.
        Lista_Movimiento_Orden_SubOrden = New List(Of TRegMovimiento)
        Try
            If ValidarConexion(pConexion) Then
                Dim _TMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                If _TMovimiento.Lista_Movimiento_Orden_SubOrden(pEmpresa, pCallCenter, pOrden_Id) Then
                    Lista_Movimiento_Orden_SubOrden = _TMovimiento.ColsList
                Else
                    Dim _TRegMovimiento As New TRegMovimiento
                    _TRegMovimiento.MsgError = _TMovimiento.MSG_Error
                    Lista_Movimiento_Orden_SubOrden.Add(_TRegMovimiento)
                End If
            Else
                Dim _TRegMovimiento As New TRegMovimiento
                _TRegMovimiento.MsgError = "Conexión inválida!"
                Lista_Movimiento_Orden_SubOrden.Add(_TRegMovimiento)
            End If
        Catch ex As Exception
            Lista_Movimiento_Orden_SubOrden = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns an order's detail lines through TMov_Inventario_Detalle, which is built with the
    ''' connection alone rather than with the extra flag that TMovimiento receives.
    ''' </summary>
    Public Function Lista_Movimiento_Orden_SubOrden_Detalle(pConexion As String, pEmpresa As Integer, pCallCenter As Integer,
                                             pOrden_Id As Long) As List(Of TRegMov_Inventario_Detalle)

        Lista_Movimiento_Orden_SubOrden_Detalle = New List(Of TRegMov_Inventario_Detalle)
        Try
            If ValidarConexion(pConexion) Then
                Dim _TMov_Inventario_Detalle As New TMov_Inventario_Detalle(_Transaccion.Conexion)
                Lista_Movimiento_Orden_SubOrden_Detalle = _TMov_Inventario_Detalle.Lista_Movimiento_Orden_SubOrden_Detalle(pEmpresa, pCallCenter, pOrden_Id)
                ' The detail entity signals failure by returning Nothing. That is replaced with a
                ' one-record list carrying its MSG_Error, so only the exception path returns
                ' Nothing to the caller.
                If IsNothing(Lista_Movimiento_Orden_SubOrden_Detalle) Then
                    Lista_Movimiento_Orden_SubOrden_Detalle = New List(Of TRegMov_Inventario_Detalle)
                    Dim _TRegMov_Inventario_Detalle As New TRegMov_Inventario_Detalle
                    _TRegMov_Inventario_Detalle.MsgError = _TMov_Inventario_Detalle.MSG_Error
                    Lista_Movimiento_Orden_SubOrden_Detalle.Add(_TRegMov_Inventario_Detalle)
                End If
            Else
                Dim _TRegMov_Inventario_Detalle As New TRegMov_Inventario_Detalle
                _TRegMov_Inventario_Detalle.MsgError = "Conexión inválida!"
                Lista_Movimiento_Orden_SubOrden_Detalle.Add(_TRegMov_Inventario_Detalle)
            End If
        Catch ex As Exception
            Lista_Movimiento_Orden_SubOrden_Detalle = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Checks adjustment quantities on a DataSet passed ByRef. The returned string is empty when
    ''' the check passes and holds the entity's message when it fails.
    ''' </summary>
    Public Function Verificar_CantidadesAjuste(pConexion As String, ByRef dsAjuste As DataSet) As String
        Verificar_CantidadesAjuste = String.Empty
        Try
            If ValidarConexion(pConexion) Then
                Dim _TAjuste As New TMovimiento(_Transaccion.Conexion, True)
                If Not _TAjuste.Verificar_CantidadesAjuste(dsAjuste) Then
                    Verificar_CantidadesAjuste = _TAjuste.MSG_Error
                End If
                ' The merge runs whether the check passed or failed, so the caller's DataSet also
                ' receives Existencias_Negativas on failure. It is skipped only when an exception
                ' leaves the Try first.
                dsAjuste.Merge(_TAjuste.Existencias_Negativas)
            Else
                Verificar_CantidadesAjuste = "Conexión inválida!"
            End If
        Catch ex As Exception
            Verificar_CantidadesAjuste = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Reads the status of one adjustment movement. The ParamFilter fields Empresa, Sucursal,
    ''' Bodega and Id map onto the Col company, branch, warehouse and movement id, and every failure
    ''' comes back as an error DataSet.
    ''' </summary>
    Public Function Movimiento_ConsultarEstado(pConexion As String, pParam As ParamFilter) As DataSet
        Movimiento_ConsultarEstado = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pParam.Empresa
                mMovimiento.Col.Suc_Id = pParam.Sucursal
                mMovimiento.Col.Bodega_Id = pParam.Bodega
                mMovimiento.Col.Mov_Id = pParam.Id
                If mMovimiento.ConsultarEstadoAjuste() Then
                    Movimiento_ConsultarEstado = mMovimiento.Data
                Else
                    Movimiento_ConsultarEstado = GenereDSError(mMovimiento.MSG_Error)
                End If
            Else
                Movimiento_ConsultarEstado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            Movimiento_ConsultarEstado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function
    ''' <summary>
    ''' Uses the same five-part key as Movimiento_ListKey, including the adjustment type. A False
    ''' result or an invalid connection gives Nothing; an exception gives an error DataSet.
    ''' </summary>
    Public Function Movimiento_ListaDatosResolucion(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pTipo As Integer, pMov_Id As Integer) As DataSet
        Movimiento_ListaDatosResolucion = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                mMovimiento.Col.Suc_Id = pSuc_Id
                mMovimiento.Col.Bodega_Id = pBodega_Id
                mMovimiento.Col.Mov_Id = pMov_Id
                mMovimiento.Col.Tipo_Ajuste = pTipo
                If mMovimiento.ListaDatosResolucion() Then
                    Movimiento_ListaDatosResolucion = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ListaDatosResolucion = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Validates a batch of articles passed as one string for a single company, branch and
    ''' warehouse; pObtieneExistencia is passed straight through to ValidaExcelMasivo. A False
    ''' result or an invalid connection leaves Nothing.
    ''' </summary>
    Public Function Movimiento_ValidaExcelMasivo(pConexion As String,
                                                 pEmp_Id As Integer,
                                                 pSuc_Id As Integer,
                                                 pBodega_Id As Integer,
                                                 pArticulos As String,
                                                 pObtieneExistencia As Boolean) As DataSet
        Movimiento_ValidaExcelMasivo = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)

                If mMovimiento.ValidaExcelMasivo(pEmp_Id, pSuc_Id, pBodega_Id, pArticulos, pObtieneExistencia) Then
                    Movimiento_ValidaExcelMasivo = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ValidaExcelMasivo = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Dashboard listing filtered by company, branch, status and adjustment type, all set on Col.
    ''' The result stays Nothing unless ListaDashboardInvWeb returns True; an exception gives an
    ''' error DataSet.
    ''' </summary>
    Public Function Movimiento_ListaDashboardInvWeb(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pEstado As String, pTipoAjuste As Integer) As DataSet
        Movimiento_ListaDashboardInvWeb = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)
                mMovimiento.Col.Emp_Id = pEmp_Id
                mMovimiento.Col.Suc_Id = pSuc_Id
                mMovimiento.Col.Estado = pEstado
                mMovimiento.Col.Tipo_Ajuste = pTipoAjuste
                If mMovimiento.ListaDashboardInvWeb() Then
                    Movimiento_ListaDashboardInvWeb = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            Movimiento_ListaDashboardInvWeb = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function


    ''' <summary>
    ''' Transfer validation for a string of articles. Unlike its neighbours, an exception also
    ''' yields Nothing, so the caller cannot tell an exception from a False result or an invalid
    ''' connection.
    ''' </summary>
    Public Function Movimiento_Validar_Traslados(pConexion As String,
                                                 pEmp_Id As Integer,
                                                 pSuc_Id As Integer,
                                                 pArticulos As String) As DataSet
        Movimiento_Validar_Traslados = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mMovimiento As New TMovimiento(_Transaccion.Conexion, True)

                If mMovimiento.ValidaTraslados(pEmp_Id, pSuc_Id, pArticulos) Then
                    Movimiento_Validar_Traslados = mMovimiento.Data
                End If
            End If
        Catch ex As Exception
            ' Here the exception is mapped to Nothing instead of GenereDSError, so no message
            ' reaches the caller.
            Movimiento_Validar_Traslados = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

#Region "Ajustes"

    ''' <summary>
    ''' Lists an adjustment's composition. TAjuste is built with the connection only, and
    ''' ComposicionList's return value becomes the result directly; an invalid connection leaves
    ''' Nothing.
    ''' </summary>
    Public Function Articulo_CompuestoList(pConexion As String, pEmpId As Integer, pSucId As Integer, pBodegaId As Integer, pAjusteId As Integer) As DataSet
        Articulo_CompuestoList = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mAjuste As New TAjuste(_Transaccion.Conexion)
                Articulo_CompuestoList = mAjuste.ComposicionList(pEmpId, pSucId, pBodegaId, pAjusteId)
            End If
        Catch ex As Exception
            Articulo_CompuestoList = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts an adjustment from a DataSet. On success it returns "ID:" followed by Col.Ajuste_Id
    ''' as read after Insert, so id 57 yields "ID:57"; on failure it returns the MSG_Error text.
    ''' Success here is not an empty string, so callers detect it by the "ID:" prefix.
    ''' </summary>
    Public Function Ajuste_Insert(pConexion As String, pDatos As DataSet) As String
        Ajuste_Insert = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mAjuste As New TAjuste(_Transaccion.Conexion)
                mAjuste.Data = pDatos
                If mAjuste.Insert() Then
                    Ajuste_Insert = "ID:" & mAjuste.Col.Ajuste_Id.ToString
                Else
                    Ajuste_Insert = mAjuste.MSG_Error
                End If
            Else
                Ajuste_Insert = "Conexión inválida!"
            End If
        Catch ex As Exception
            Ajuste_Insert = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Updates an adjustment from a DataSet through Modify and returns an empty string on success,
    ''' otherwise the entity message, the invalid-connection text or the exception message.
    ''' </summary>
    Public Function Ajuste_Update(pConexion As String, pDatos As DataSet) As String
        Ajuste_Update = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mAjuste As New TAjuste(_Transaccion.Conexion)
                mAjuste.Data = pDatos
                If Not mAjuste.Modify() Then
                    Ajuste_Update = mAjuste.MSG_Error
                End If
            Else
                Ajuste_Update = "Conexión inválida!"
            End If
        Catch ex As Exception
            Ajuste_Update = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one adjustment by company, branch, warehouse and adjustment id. All four are set on
    ''' Col because Remove takes no arguments.
    ''' </summary>
    Public Function Ajuste_Delete(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As String
        Ajuste_Delete = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim mAjuste As New TAjuste(_Transaccion.Conexion)
                mAjuste.Col.Emp_Id = pEmp_Id
                mAjuste.Col.Suc_Id = pSuc_Id
                mAjuste.Col.Bodega_Id = pBodega_Id
                mAjuste.Col.Ajuste_Id = pAjuste_Id
                If Not mAjuste.Remove() Then
                    Ajuste_Delete = mAjuste.MSG_Error
                End If
            Else
                Ajuste_Delete = "Conexión inválida!"
            End If
        Catch ex As Exception
            Ajuste_Delete = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

    ''' <summary>
    ''' Loads one adjustment by the same four-part key. A False result or an invalid connection
    ''' returns Nothing; an exception returns an error DataSet.
    ''' </summary>
    Public Function Ajuste_ListKey(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pBodega_Id As Integer, pAjuste_Id As Integer) As DataSet
        Ajuste_ListKey = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim mAjuste As New TAjuste(_Transaccion.Conexion)
                mAjuste.Col.Emp_Id = pEmp_Id
                mAjuste.Col.Suc_Id = pSuc_Id
                mAjuste.Col.Bodega_Id = pBodega_Id
                mAjuste.Col.Ajuste_Id = pAjuste_Id
                If mAjuste.ListKey() Then
                    Ajuste_ListKey = mAjuste.Data
                End If
            End If
        Catch ex As Exception
            Ajuste_ListKey = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Function

#End Region

End Class
