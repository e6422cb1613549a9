' Exposes order, dispatch and picking operations as thin methods over data-access classes, all
' built on the shared _Transaccion.Conexion. Most methods create one helper (order header,
' suborder header or detail, branch parameters, menu options or branch catalog), put key values on
' its Col record or pass arguments straight through, and return its answer. Each method except the
' two private lookups closes the shared connection in a Finally block, so every call is a
' self-contained round trip. Exceptions become False, Nothing or a message string instead of
' propagating. Dispatch validation is the one method with real logic: it combines a time analysis,
' the order's invoicing branch, detail flags and inventory movement states into a status code.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.EXPRESS


Partial Public Class TExpress
    Inherits TControlBusiness

    ''' <summary>
    ''' Hands the marking of the delivery person as en route for the given orders to the
    ''' order-header class. Parameters declared without As are Object, so their types are resolved
    ''' late inside the helper, and pConexion is not checked here as it is in the product queries.
    ''' </summary>
    Public Function AR_Repartidor_En_Ruta(pConexion, empresaId, callCenterId, repartidorId, ordenes, setEnRoute) As Boolean
        Dim resultado As Boolean = False
        Try
            resultado = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).AR_Repartidor_En_Ruta(empresaId, callCenterId, repartidorId, ordenes, setEnRoute)
        Catch ex As Exception
            ' A False result does not tell an exception apart from a refusal by the helper.
            resultado = False
        Finally
            ' The shared connection is closed on every path, whether the call succeeded or failed.
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function


    ''' <summary>
    ''' The order key travels on the helper's Col record, not as call arguments, so company, call
    ''' center and order must be set before AR_Obtener_Productos_Orden runs. The result is Nothing
    ''' for an invalid connection or any exception.
    ''' </summary>
    Function AR_Obtener_Productos_Orden(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, pOrden As Integer) As List(Of Object)
        Dim result As List(Of Object) = Nothing
        Dim Lista As List(Of Object)

        Try

            If ValidarConexion(pConexion) Then

                Dim tm_Exp_Orden_Encabezado_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                tm_Exp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                tm_Exp_Orden_Encabezado_Par.Col.CC_Id = pCallCenter
                tm_Exp_Orden_Encabezado_Par.Col.Orden_Id = pOrden

                Lista = New List(Of Object)
                result = tm_Exp_Orden_Encabezado_Par.AR_Obtener_Productos_Orden

            Else
                result = Nothing
            End If
            ' Returning inside Try still runs the Finally close before control leaves the method.
            Return result
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Multi-order form of the query above: Col carries only company and call center, and the set
    ''' of orders goes to the helper as a single string whose format the helper defines.
    ''' </summary>
    Function AR_Obtener_Productos_Ordenes(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, ordenes As String) As List(Of Object)
        Dim result As List(Of Object) = Nothing
        Dim Lista As List(Of Object)

        Try

            If ValidarConexion(pConexion) Then

                Dim tm_Exp_Orden_Encabezado_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                tm_Exp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                tm_Exp_Orden_Encabezado_Par.Col.CC_Id = pCallCenter

                Lista = New List(Of Object)
                result = tm_Exp_Orden_Encabezado_Par.AR_Obtener_Productos_Ordenes(ordenes)

            Else
                result = Nothing
            End If
            Return result
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns a status string, not a Boolean. It is "0" when the order is invoiced at another
    ''' branch or a listed detail has a nonzero Detalle_Facturar, and "1" when no inventory movement
    ''' exists outside state GU. It is "2" when at least one non-GU movement is AP, and "3" or "4"
    ''' from received quantities otherwise. An invalid connection gives "Conexión inválida" and any
    ''' exception gives its message, so callers must tell codes apart from error text.
    ''' </summary>
    Public Function Exp_Validar_Despacho_Orden_Ecommerce(pConexion As String, pEmpresa As Integer, pCallcenter As Integer, pOrden As Long, pSucursal As Integer, pListaDetalle As List(Of TRegExpOrdenes_A_Pantalla)) As String
        Dim resultado As String = "0"

        Try
            If ValidarConexion(pConexion) Then
                Dim ltp_detalles As Integer = 0
                Dim tm_analisis_tiempos As New WELVAVEX.EXPRESS.TExpAnalisisTiemposPorOrdenPAR(_Transaccion.Conexion)

                tm_analisis_tiempos.Col.Emp_Id = pEmpresa
                tm_analisis_tiempos.Col.CC_id = pCallcenter
                tm_analisis_tiempos.Col.Orden_Id = pOrden
                ' The time analysis for the order runs before any check, so it happens even when
                ' the method later returns "0" or an error message.
                tm_analisis_tiempos.Exp_Analiza_Tiempo_Ordenes_Par()

                'Recuperar los detalles y validar si todos los que se estan aguardando 
                'Como despacado este en cero
                Dim tm_Exp_Orden_Encabezado_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                tm_Exp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                tm_Exp_Orden_Encabezado_Par.Col.CC_Id = pCallcenter
                tm_Exp_Orden_Encabezado_Par.Col.Orden_Id = pOrden

                Dim tr_Exp_Orden_Encabezado_Par As New TRegExp_Orden_Encabezado_Par

                ' ListKey loads the header by the key set on Col. On failure the helper's message
                ' is thrown, and the Catch turns it into the return value.
                If Not tm_Exp_Orden_Encabezado_Par.ListKey Then
                    Throw New Exception(tm_Exp_Orden_Encabezado_Par.MSG_Error)
                End If

                ' After ListKey, Col holds the loaded header, and its Suc_Factura is compared with
                ' the requested branch.
                tr_Exp_Orden_Encabezado_Par = tm_Exp_Orden_Encabezado_Par.Col

                If IsNothing(tr_Exp_Orden_Encabezado_Par) Then
                    Throw New Exception(tm_Exp_Orden_Encabezado_Par.MSG_Error)
                Else
                    Dim es_misma As Boolean = False
                    If tr_Exp_Orden_Encabezado_Par.Suc_Factura = pSucursal Then
                        es_misma = True
                    End If

                    If es_misma Then
                        ' Counts details whose Detalle_Facturar is zero. An empty list gives 0 = 0
                        ' and passes. Three details with two zeros give 2 ≠ 3, so the result is
                        ' "0".
                        For Each it_items As TRegExpOrdenes_A_Pantalla In pListaDetalle
                            If it_items.Detalle_Facturar = 0 Then
                                ltp_detalles += 1
                            End If
                        Next

                        If ltp_detalles = pListaDetalle.Count Then
                            Dim trans_pick As New List(Of TRegMovimiento)
                            Dim tm_Exp_Suborden_Encabezado_Par As New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion)
                            Dim tif_inv As New TInventario
                            'Validar que el en el inventario halla traslados Completos
                            trans_pick = tif_inv.Lista_Movimiento_Orden_SubOrden(pConexion, pEmpresa, pCallcenter, pOrden)

                            ' A lone record with MsgError text is how the inventory lookup reports
                            ' a problem. "No hay datos" means there are no movements, so the list
                            ' is emptied and the flow goes on to "1". Any other message is thrown.
                            If trans_pick.Count > 0 Then
                                If trans_pick.Count = 1 Then
                                    If trans_pick(0).MsgError.Trim.Length > 0 Then
                                        If trans_pick(0).MsgError.Trim <> "No hay datos" Then
                                            Throw New Exception(trans_pick(0).MsgError)
                                        End If
                                        trans_pick = New List(Of TRegMovimiento)
                                    End If
                                End If
                            End If

                            ' Movements in state GU are left out. States GU, AP, PE leave AP and
                            ' PE, where one non-AP is fewer than two, giving "2". Only GU
                            ' movements leave the list empty, giving "1".
                            Dim cont As List(Of TRegMovimiento) = trans_pick.Where(Function(p) p.Estado <> "GU").Select(Function(A) A).ToList

                            If cont.Count > 0 Then
                                Dim cont_no_aprobados As Integer = cont.Where(Function(A) A.Estado <> "AP").Select(Function(A) A).ToList.Count

                                ' This comparison holds exactly when at least one remaining
                                ' movement is in state AP.
                                If cont_no_aprobados < cont.Count Then
                                    resultado = "2"
                                Else
                                    ' Only details whose requested quantity equals the
                                    ' received quantity are summed. Example: (5 requested, 5
                                    ' received) and (2, 0) give 5, so "3"; a single (0, 0)
                                    ' gives 0, so "4". A lone record with an error other than
                                    ' "No hay datos" is thrown, as for trans_pick.
                                    Dim detalle As List(Of TRegMov_Inventario_Detalle) = tif_inv.Lista_Movimiento_Orden_SubOrden_Detalle(pConexion, pEmpresa, pCallcenter, pOrden)
                                    If detalle.Count = 1 AndAlso detalle(0).MsgError.Trim.Length > 0 AndAlso detalle(0).MsgError.Trim <> "No hay datos" Then
                                        Throw New Exception(detalle(0).MsgError)
                                    End If
                                    Dim listaTemporal As IEnumerable(Of TRegMov_Inventario_Detalle) =
                                        From p In detalle
                                        Where p.Cantidad = p.Cantidad_Recibida

                                    ' Summing an empty sequence gives 0, so no fully received
                                    ' detail leads to "4". A sum beyond Int32 makes
                                    ' Convert.ToInt32 throw, and the overflow message is returned.
                                    Dim tmp_datos_orden As Integer = Convert.ToInt32(listaTemporal.Sum(Function(a) a.Cantidad_Recibida))

                                    If tmp_datos_orden = 0 Then 'aqui ya puede aprobar los listos 
                                        resultado = "4"
                                    Else
                                        resultado = "3"
                                    End If

                                End If
                            Else
                                resultado = "1"
                            End If
                        Else
                            resultado = "0"
                            ' Leaving early still passes through the Finally close.
                            Return resultado
                        End If
                    Else
                        resultado = "0"
                        Return resultado
                    End If
                End If

            Else
                ' This text differs from every numeric code, so callers can recognise it.
                resultado = "Conexión inválida"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resultado
    End Function

    ''' <summary>
    ''' Passes the store-pickup interval query to the branch parameters class. The dictionary keys
    ''' come from that class, and any exception returns Nothing.
    ''' </summary>
    Public Function Picking_Obtener_Intervalo_Recoger_Tienda(pConexion As String, empresaId As Integer, sucursalId As Integer) As Dictionary(Of String, Object)
        Dim result As Dictionary(Of String, Object) = Nothing
        Try
            result = New Parametros.TParametrosSucursal(_Transaccion.Conexion).Picking_Obtener_Intervalo_Recoger_Tienda(empresaId, sucursalId)

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Fetches the transfer tied to the order at a branch. Note that sucursalId is passed before
    ''' ordenId and callCenterId. Any exception returns Nothing.
    ''' </summary>
    Public Function Picking_Obtener_Traslado(pConexion, empresaId, sucursalId, ordenId, callCenterId) As Object
        Dim result As Object = Nothing
        Try
            result = New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion).Picking_Obtener_Traslado(empresaId, sucursalId, ordenId, callCenterId)

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Applies the inventory movement linked to the order's suborder at sucursalOrdenId. The result
    ''' starts as value False with an empty message, and it stays that way when the movement is not
    ''' found or its data lacks two non-empty tables. When Aplicar fails, its error message fills
    ''' "message". An exception returns Nothing, not a dictionary, so callers must check for Nothing
    ''' before reading keys.
    ''' </summary>
    Public Function Picking_Aplicar_Traslado(pConexion, usuarioId, empresaId, ordenId, callCenterId, sucursalOrdenId) As Dictionary(Of String, Object)
        Dim result As New Dictionary(Of String, Object)
        result.Add("value", False)
        result.Add("message", "")

        Try
            Dim mov As New WELVAVEX.Inventario.TMovimiento(_Transaccion.Conexion, True)
            Dim movReg As New TRegMovimiento

            movReg.Emp_Id = empresaId
            movReg.Suc_Id = sucursalOrdenId
            ' The warehouse and movement id come from the private lookups below. These do not
            ' close the connection, so they can run here before this method's own Finally.
            movReg.Bodega_Id = Picking_Obtener_Bodega_Facturacion(empresaId, sucursalOrdenId, callCenterId, ordenId)
            movReg.Mov_Id = Picking_Obtener_Movimiento_Suborden(empresaId, callCenterId, ordenId, sucursalOrdenId)

            mov.Col = movReg

            If mov.ListKey() Then
                Dim ds As DataSet = mov.Data

                If Not IsNothing(ds) Then

                    ' Goes ahead only when the loaded DataSet has exactly two tables and each has
                    ' at least one row.
                    If ds.Tables.Count = 2 And (ds.Tables(0).Rows.Count > 0 And ds.Tables(1).Rows.Count > 0) Then
                        'Aplicar el movimiento
                        ds.Tables(0).Rows(0).Item("Mov_Estado") = "AP"
                        ' Only the first row of the first table receives the AP state, the
                        ' applying user and the server's local time before the DataSet is handed
                        ' back to mov.
                        ds.Tables(0).Rows(0).Item("Mov_Usuario_Aplica") = usuarioId
                        ds.Tables(0).Rows(0).Item("Mov_Fecha_Aplicado") = Date.Now
                        mov.Data = ds

                        ' The Boolean from Aplicar is stored as Object, so the following Not is
                        ' resolved through late-bound conversion.
                        result.Item("value") = mov.Aplicar

                        If Not result.Item("value") Then
                            result.Item("message") = mov.MSG_Error
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Returns the movement id for the order's suborder at a branch. Like the bodega lookup below,
    ''' it leaves the connection open because its caller closes it.
    ''' </summary>
    Private Function Picking_Obtener_Movimiento_Suborden(empresaId, callCenterId, ordenId, sucursalOrdenId) As Object
        Return New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Obtener_Movimiento_Suborden(empresaId, callCenterId, ordenId, sucursalOrdenId)
    End Function

    ''' <summary>
    ''' Parameter order here is company, branch, call center, order, which differs from the movement
    ''' lookup above, and the caller passes values in this order.
    ''' </summary>
    Private Function Picking_Obtener_Bodega_Facturacion(empresaId, sucursalId, callCenterId, ordenId) As Object
        Return New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Obtener_Bodega_Facturacion(empresaId, sucursalId, callCenterId, ordenId)
    End Function

    ''' <summary>
    ''' Hands the picking step to the suborder-header class. A False result covers both a refusal by
    ''' the helper and an exception.
    ''' </summary>
    Public Function Picking_Aplicar_Picking(pConexion, usuarioId, empresaId, sucursalId, ordenId, callCenterId) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion).Picking_Aplicar_Picking(usuarioId, empresaId, sucursalId, ordenId, callCenterId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Records the audited quantity for one product of the order at a branch through the
    ''' suborder-detail class.
    ''' </summary>
    Public Function Picking_Auditar_Producto_Orden(pConexion, usuarioId, empresaId, sucursalId, ordenId, callCenterId, productoId, cantidadAuditada) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Suborden_Detalle_Par(_Transaccion.Conexion).Picking_Auditar_Producto_Orden(usuarioId, empresaId, sucursalId, ordenId, callCenterId, productoId, cantidadAuditada)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Like the other Boolean checks below, this maps any exception to False, so a failed query
    ''' reads the same as "not pending".
    ''' </summary>
    Public Function Picking_Suborden_Esta_Pendiente(pConexion As String, empresaId As Integer, sucursalId As Integer, callCenterId As Integer, ordenId As Integer) As Boolean
        Dim result As Boolean = False
        Try
            result = New TExp_Suborden_Encabezado_Par(_Transaccion.Conexion).Picking_Suborden_Esta_Pendiente(empresaId, sucursalId, callCenterId, ordenId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Order-level form of the pending check, with no branch argument.
    ''' </summary>
    Public Function Picking_Orden_Esta_Pendiente(pConexion As String, empresaId As Integer, callCenterId As Integer, ordenId As Integer) As Boolean
        Dim result As Boolean = False
        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Orden_Esta_Pendiente(empresaId, callCenterId, ordenId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' The order id comes first in this signature, unlike most of its neighbours, and it is passed
    ''' on in the same order.
    ''' </summary>
    Public Function Picking_Suborden_Esta_Auditada(pConexion As String, ordenId As Integer, empresaId As Integer, callCenterId As Integer, sucursalId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Suborden_Esta_Auditada(ordenId, empresaId, callCenterId, sucursalId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Checks by transfer id, not by order, whether that transfer was applied at the branch.
    ''' </summary>
    Public Function Picking_Traslado_Fue_Aplicado(pConexion As String, empresaId As Integer, sucursalId As Integer, trasladoId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Traslado_Fue_Aplicado(empresaId, sucursalId, trasladoId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Suborder-level transfer check for one branch. An exception reads as "no transfer required".
    ''' </summary>
    Public Function Picking_Suborden_Requiere_Traslado(pConexion As String, empresaId As Integer, sucursalId As Integer, callCenterId As Integer, ordenId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Suborden_Requiere_Traslado(empresaId, sucursalId, callCenterId, ordenId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Order-level form of the transfer-required check.
    ''' </summary>
    Public Function Picking_Orden_Requiere_Traslado(pConexion As String, empresaId As Integer, callCenterId As Integer, ordenId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Orden_Requiere_Traslado(empresaId, callCenterId, ordenId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Order-level form of the audit check. As in the suborder form, the order id comes first.
    ''' </summary>
    Public Function Picking_Orden_Esta_Auditada(pConexion As String, ordenId As Integer, empresaId As Integer, callCenterId As Integer) As Boolean
        Dim result As Boolean = False

        Try
            result = New TExp_Orden_Encabezado_Par(_Transaccion.Conexion).Picking_Orden_Esta_Auditada(ordenId, empresaId, callCenterId)
        Catch ex As Exception
            result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Works like AR_Obtener_Productos_Orden but also sets Suc_Factura on Col to narrow the query
    ''' to one branch. sucursalId is Object, so that assignment is converted at run time.
    ''' </summary>
    Function Picking_Obtener_Productos_Orden(pConexion As String, pEmpresa As Integer, pCallCenter As Integer, sucursalId As Object, ordenId As Integer) As List(Of Object)
        Dim result As List(Of Object) = Nothing
        Dim Lista As List(Of Object)

        Try

            If ValidarConexion(pConexion) Then

                Dim tm_Exp_Orden_Encabezado_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
                tm_Exp_Orden_Encabezado_Par.Col.Emp_Id = pEmpresa
                tm_Exp_Orden_Encabezado_Par.Col.CC_Id = pCallCenter
                tm_Exp_Orden_Encabezado_Par.Col.Suc_Factura = sucursalId
                tm_Exp_Orden_Encabezado_Par.Col.Orden_Id = ordenId
                Lista = New List(Of Object)
                result = tm_Exp_Orden_Encabezado_Par.Picking_Obtener_Productos_Orden

            Else
                result = Nothing
            End If
            Return result
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Copies the helper's menu options into a new List(Of Object). An invalid connection records
    ''' an error through GenereDSError and returns Nothing, and a Nothing list from the helper also
    ''' gives Nothing.
    ''' </summary>
    Function Picking_Obtener_Opciones_Menu(pConexion As String, opciones As String) As List(Of Object)
        Dim result As List(Of Object) = Nothing
        Dim Lista As List(Of Object)

        Try

            If ValidarConexion(pConexion) Then
                Lista = New Seguridad.TSegMenuOpcionesXUsuario(_Transaccion.Conexion).Picking_Obtener_Opciones_Menu(opciones)

                If Not IsNothing(Lista) Then

                    result = New List(Of Object)

                    For Each item As Object In Lista
                        result.Add(item)
                    Next

                End If
            Else
                GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            result = Nothing

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns the branches of the order that the user may see, with each TRegSucursal added to a
    ''' List(Of Object). The helper takes its arguments in reverse order (order, call center,
    ''' company, user). An empty list yields an empty result, while Nothing, an invalid connection
    ''' or an exception yields Nothing.
    ''' </summary>
    Function Picking_Obtener_Sucursales_Orden_Seg_Usuario(pConexion As String, usuarioId As Integer, empId As Integer, callCenterId As Integer, ordenId As Integer) As List(Of Object)
        Dim result As List(Of Object) = Nothing

        Dim Lista As List(Of TRegSucursal)

        Try

            If ValidarConexion(pConexion) Then

                Lista = New Catalogos.TSucursal(_Transaccion.Conexion).Picking_Obtener_Sucursales_Orden_Seg_Usuario(ordenId, callCenterId, empId, usuarioId)

                If Not IsNothing(Lista) Then

                    result = New List(Of Object)

                    For Each item As TRegSucursal In Lista
                        result.Add(item)
                    Next

                End If
            Else
                GenereDSError("Conexión inválida")
            End If
        Catch ex As Exception
            result = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function


End Class
