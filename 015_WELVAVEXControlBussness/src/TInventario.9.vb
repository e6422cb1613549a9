' Exposes inventory physical-count operations to web callers as thin wrappers over
' WELVAVEX.Inventario.TConteoProducto and TConteoProductoDistribucion. Most methods follow the
' same sequence: call ValidarConexion on the supplied connection string, build a fresh table
' object over _Transaccion.Conexion, and load the count key (company, branch, warehouse, type and
' count id) into its Col record. They then invoke one operation and translate its outcome. String
' results use an empty string for success and otherwise carry error text or an "ID:" prefixed key,
' while DataSet results carry data, an error DataSet built by GenereDSError, or Nothing. The only
' state shared between calls is _Transaccion, whose connection each method closes in its Finally
' block whatever the outcome.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Partial Public Class TInventario
    Inherits TControlBusiness

    ''' <summary>
    ''' Records a counted quantity for one article at an X/Y/Z location within a count. The count
    ''' key goes onto Col, while article, quantity, effect, equivalence, presentation type and the
    ''' three position ids go as arguments to TConteoProducto.Conteo_WebUpdateUbicacion. Returns ""
    ''' on success, otherwise the table's MSG_Error, a fixed invalid-connection text, or the
    ''' exception message.
    ''' </summary>
    Public Function Conteo_WebUpdateUbicacion(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, _
                        ByVal pBodega_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, _
                        ByVal pArticulo_Id As String, ByVal pCantidad As Double, ByVal pEfecto As String, _
                        ByVal pEquivalencia As Double, ByVal pTipoPresentacion As Integer, _
                        ByVal pPosicion_X_Id As String, ByVal pPosicion_Y_Id As String, ByVal pPosicion_Z_Id As String) As String
        ' Starts empty so that an empty return is the success signal; only the failure branches
        ' below overwrite it.
        Dim vMsgError As String = String.Empty
        Try
            If ValidarConexion(pConexion) = True Then
                ' Built on _Transaccion.Conexion only after validation has passed, since the table
                ' object reads and writes through that shared connection.
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_Id
                vConteoProducto.Col.Suc_Id = pSuc_Id
                vConteoProducto.Col.Bodega_Id = pBodega_Id
                vConteoProducto.Col.Conteo_Id = pConteo_Id
                vConteoProducto.Col.Tipo = pTipo
                ' The key fields above must be set before this call; the operation takes only
                ' article and location data as arguments and relies on Col to know which count to
                ' update.
                If Not vConteoProducto.Conteo_WebUpdateUbicacion(pArticulo_Id, pCantidad, pEfecto, pEquivalencia, pTipoPresentacion, pPosicion_X_Id, pPosicion_Y_Id, pPosicion_Z_Id) Then
                    vMsgError = vConteoProducto.MSG_Error
                End If
            Else
                ' Returned as plain text, so callers distinguish this case from a business failure
                ' only by comparing the message.
                vMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            ' An exception is reported as its message string, in the same slot as business errors,
            ' so the caller cannot tell the two kinds of failure apart by type.
            vMsgError = ex.Message
        Finally
            ' Runs on success, failure and exception alike, including when validation failed, so
            ' every exit path passes through the close.
            _Transaccion.Conexion.Close()
        End Try
        Return vMsgError
    End Function
    ''' <summary>
    ''' Applies a whole count and stamps the applying user. It first loads the stored count record
    ''' by key, then hands that record, with Usuario_Aplica set, to a second TConteoProducto whose
    ''' Aplicar does the work. Returns "" on success or the message from whichever step failed.
    ''' </summary>
    Public Function ConteoProductos_Aplicar_Web(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, _
                                                ByVal pBodega_Id As Integer, ByVal pTipo As Integer, ByVal pConteo_Id As Integer, ByVal pUsuarioAplica As Integer) As String
        Dim vMsgError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vRow As New WELVAVEX.AccesoTablas.TRegConteoProducto
                Dim vTabla As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vTabla.Col.Emp_Id = pEmp_Id
                vTabla.Col.Suc_Id = pSuc_Id
                vTabla.Col.Bodega_Id = pBodega_Id
                vTabla.Col.Tipo = pTipo
                vTabla.Col.Conteo_Id = pConteo_Id
                ' ListKey looks up the count by the five key fields; when it returns False, the
                ' lookup's MSG_Error is returned and Aplicar is never reached.
                If vTabla.ListKey Then
                    ' Takes the record as loaded, so Aplicar sees the stored fields and not just
                    ' the five key values set above.
                    vRow = vTabla.Col
                    vRow.Usuario_Aplica = pUsuarioAplica
                    ' A separate table object receives the loaded record as its Col; Aplicar then
                    ' runs against that object rather than the lookup object.
                    Dim vTablaNew As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                    vTablaNew.Col = vRow
                    ' The empty True branch leaves vMsgError as "", so the caller sees an empty
                    ' string on success.
                    If vTablaNew.Aplicar Then
                    Else
                        vMsgError = vTablaNew.MSG_Error
                    End If
                Else
                    ' Reached when the key lookup fails, so the caller gets the lookup's message,
                    ' not one from Aplicar.
                    vMsgError = vTabla.MSG_Error
                End If
            Else
                vMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsgError
    End Function
    ''' <summary>
    ''' Returns the presentation data of one article for a company; only Emp_Id is placed on Col and
    ''' the article id is passed as an argument.
    ''' </summary>
    Public Function ConteoProductos_ObtenerPresentacionArticulo(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pArticulo_Id As String) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmpId
                ' When the lookup returns False the DataSet stays Nothing; unlike the connection
                ' and exception cases, no error DataSet is built, so callers must check for
                ' Nothing as well as for an error DataSet.
                If vConteoProducto.ObtenerPresentacionArticulo(pArticulo_Id) Then
                    vDs = vConteoProducto.Data
                End If
            Else
                ' GenereDSError packs the message into a DataSet, so callers that expect data
                ' receive the error through the same return type.
                vDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            ' Exceptions take the same route as the invalid-connection case, wrapped into an error
            ' DataSet instead of propagating.
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vDs
    End Function
    ''' <summary>
    ''' Lists counts for a company and branch within a date range, filtered by type, state and
    ''' warehouse.
    ''' </summary>
    Public Function ConteoProductos_ListaXFechasWeb(ByVal pConexion As String, _
                                                    ByVal pEmpId As Integer, ByVal pSucId As Integer, _
                                                    ByVal pTipo As String, ByVal pEstado As String, ByVal pBodega As Integer, ByVal pFechaDesde As Date, _
                                                    ByVal pFechaHasta As Date) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                ' Only company and branch go onto Col; type and state are passed as strings, and
                ' warehouse and both dates as arguments, so ListaXFechasWeb applies those filters
                ' itself rather than reading them from Col.
                vConteoProducto.Col.Emp_Id = pEmpId
                vConteoProducto.Col.Suc_Id = pSucId
                If vConteoProducto.ListaXFechasWeb(pTipo, pEstado, pBodega, pFechaDesde, pFechaHasta) Then
                    vDs = vConteoProducto.Data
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
    ''' <summary>
    ''' Looks up one scanned article within a specific count and returns its data.
    ''' </summary>
    Public Function ConteoProductos_ScaneaArticuloWeb(ByVal pConexion As String, _
                                                      ByVal pEmpId As Integer, ByVal pSucId As Integer, _
                                                      ByVal pConteo_Id As Integer, ByVal pTipo As Integer, _
                                                      ByVal pArticulo_Id As String) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmpId
                vConteoProducto.Col.Suc_Id = pSucId
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_Id
                ' A False result yields Nothing rather than an error DataSet; only an invalid
                ' connection or an exception produces an error DataSet here.
                If vConteoProducto.ScaneaArticuloWeb(pArticulo_Id) Then
                    vDs = vConteoProducto.Data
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
    ''' <summary>
    ''' Returns the scanned articles of a count, optionally narrowed to one warehouse.
    ''' </summary>
    Public Function ConteoProductos_ScaneaArticulosWeb(ByVal pConexion As String, _
                                                       ByVal pEmpId As Integer, ByVal pSucId As Integer, _
                                                       ByVal pConteo_Id As Integer, ByVal pTipo As Integer, _
                                                       Optional ByVal pBodega As Integer = 0) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmpId
                vConteoProducto.Col.Suc_Id = pSucId
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_Id
                ' pBodega defaults to 0, so callers that omit it send Bodega_Id = 0 to
                ' ScaneaArticulosWeb; how that value is treated is decided inside that method.
                vConteoProducto.Col.Bodega_Id = pBodega
                If vConteoProducto.ScaneaArticulosWeb() Then
                    vDs = vConteoProducto.Data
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
    ''' <summary>
    ''' Searches articles for a physical count with a free-text filter; the count key goes onto Col
    ''' and pFiltro is passed through unchanged.
    ''' </summary>
    Public Function Lista_Articulos_Busqueda_Toma_Fisica_Web(ByVal pConexion As String, _
                                                        ByVal pEmp_Id As Integer, _
                                                        ByVal pSuc_Id As Integer, _
                                                        ByVal pConteo_Id As Integer, _
                                                        ByVal pFiltro As String, _
                                                        ByVal pTipo_Id As Integer) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_Id
                vConteoProducto.Col.Suc_Id = pSuc_Id
                vConteoProducto.Col.Conteo_Id = pConteo_Id
                vConteoProducto.Col.Tipo = pTipo_Id
                If vConteoProducto.Lista_Articulos_Busqueda_Toma_Fisica_Web(pFiltro) Then
                    vDs = vConteoProducto.Data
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
    ''' <summary>
    ''' Returns report data for one count from Imprimir_Conteo_Diferencia_Conteo, keyed by all five
    ''' Col fields.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Conteo_Diferencia_Conteo(ByVal pConexion As String, _
                                                                 ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            ' There is no Else here, so an invalid connection returns Nothing instead of an error
            ' DataSet, and the caller cannot tell it apart from a False result. The print methods
            ' that follow behave the same way.
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Conteo_Diferencia_Conteo() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Same key setup and result handling as ConteoProductos_Imprimir_Conteo_Diferencia_Conteo,
    ''' calling Imprimir_Conteo_Diferencia_Saldo instead.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Conteo_Diferencia_Saldo(ByVal pConexion As String, _
                                                                 ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Conteo_Diferencia_Saldo() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Same five-field key, calling Imprimir_Conteo_Distribucion; an invalid connection and a False
    ''' result both return Nothing.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Conteo_Distribucion(ByVal pConexion As String, _
                                                                 ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                 ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Conteo_Distribucion() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Same pattern, calling Imprimir_Diferencia_General.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Diferencia_General(ByVal pConexion As String, _
                                                                ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Diferencia_General() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Same pattern, calling Imprimir_Diferencia_Conteo, which is a different method from the
    ''' Imprimir_Conteo_Diferencia_Conteo used above despite the similar name.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Diferencia_Conteo(ByVal pConexion As String, _
                                                                ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Diferencia_Conteo() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Same pattern, calling Imprimir_Diferencia_Saldo.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Diferencia_Saldo(ByVal pConexion As String, _
                                                                ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If vConteoProducto.Imprimir_Diferencia_Saldo() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Returns report data filtered by quantity and cost ranges; pEsPrecio selects between two
    ''' report methods that take the same four range bounds.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Valoracion_Diferencia(ByVal pConexion As String, _
                                                                   ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                                                   ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer, _
                                                                   ByVal pCantidad_Desde As Double, ByVal pCantidad_Hasta As Double, _
                                                                   ByVal pCosto_Desde As Double, ByVal pCosto_Hasta As Double, pEsPrecio As Boolean) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                ' False keeps the cost-based Imprimir_Valoracion_Diferencia, and True switches to
                ' Imprimir_Valoracion_Diferencia_Precio, which takes one extra argument that is
                ' fixed at 0 here and not exposed to callers. For example, pEsPrecio = True with
                ' quantities 1 to 10 and costs 0 to 500 calls the price variant with (1, 10, 0,
                ' 500, 0).
                If pEsPrecio = False Then
                    If vConteoProducto.Imprimir_Valoracion_Diferencia(pCantidad_Desde, pCantidad_Hasta, pCosto_Desde, pCosto_Hasta) Then
                        vDs = vConteoProducto.Data
                    End If
                Else
                    If vConteoProducto.Imprimir_Valoracion_Diferencia_Precio(pCantidad_Desde, pCantidad_Hasta, pCosto_Desde, pCosto_Hasta, 0) Then
                        vDs = vConteoProducto.Data
                    End If
                End If


            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function
    ''' <summary>
    ''' Runs Inicializar_Existencia_Inicio for one count and returns "" on success or the failure
    ''' message.
    ''' </summary>
    Public Function ConteoProductos_Inicializar_Existencia_Inicio(ByVal pConexion As String, _
                                        ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                       ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As String
        Dim vMSG As String = ""
        Try

            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                ' The empty True branch leaves vMSG as "", which is how success reaches the
                ' caller.
                If vConteoProducto.Inicializar_Existencia_Inicio() Then

                Else
                    vMSG = vConteoProducto.MSG_Error
                End If
            Else
                vMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG
    End Function
    ''' <summary>
    ''' Checks an article for a company through Verifica_Articulo_Hijo, which takes company and
    ''' article as arguments instead of reading them from Col.
    ''' </summary>
    Public Function ConteoProductos_Verifica_Articulo_Hijo(ByVal pConexion As String, _
                                                           ByVal pEmp_Id As Integer, _
                                                           ByVal pArticulo_Id As String) As String
        Dim vMsgError As String = ""
        Try
            Dim vTabla As WELVAVEX.Inventario.TConteoProducto
            If ValidarConexion(pConexion) Then
                vTabla = New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                ' The Boolean result of the check is not examined; MSG_Error is returned as is, so
                ' the caller sees whatever text the check leaves there, whether it succeeded or
                ' not.
                vTabla.Verifica_Articulo_Hijo(pEmp_Id, pArticulo_Id)
                vMsgError = vTabla.MSG_Error
            Else
                vMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMsgError = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsgError
    End Function
    ''' <summary>
    ''' Returns the state of one count, with the key taken from a ParamFilter whose Empresa,
    ''' Sucursal, Bodega, TipoConteo and Id map onto the five Col fields.
    ''' </summary>
    Public Function ConteoProductos_ConsultarEstado(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim vDs As DataSet = Nothing

        Try
            ' There is no Else, so an invalid connection returns Nothing, just like a False from
            ' ConsultarEstadoConteo.
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pParam.Empresa
                vConteoProducto.Col.Suc_Id = pParam.Sucursal
                vConteoProducto.Col.Bodega_Id = pParam.Bodega
                vConteoProducto.Col.Tipo = pParam.TipoConteo
                vConteoProducto.Col.Conteo_Id = pParam.Id
                If vConteoProducto.ConsultarEstadoConteo() Then
                    vDs = vConteoProducto.Data
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return vDs
    End Function

    ''' <summary>
    ''' Runs VerificarSubConteos for one count; returns "" when it passes and MSG_Error when it
    ''' returns False.
    ''' </summary>
    Public Function ConteoProductos_VerificarSubConteos(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As String
        Dim vMSG As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProducto As New WELVAVEX.Inventario.TConteoProducto(_Transaccion.Conexion)
                vConteoProducto.Col.Emp_Id = pEmp_id
                vConteoProducto.Col.Suc_Id = pSuc_id
                vConteoProducto.Col.Bodega_Id = pBodega_id
                vConteoProducto.Col.Tipo = pTipo
                vConteoProducto.Col.Conteo_Id = pConteo_id
                If Not vConteoProducto.VerificarSubConteos() Then
                    vMSG = vConteoProducto.MSG_Error
                End If
            Else
                vMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG = ex.Message()
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG
    End Function

    ''' <summary>
    ''' Loads one distribution sub-count header by its six-part key, which is the count key plus
    ''' SubConteo_Id, and returns the loaded record.
    ''' </summary>
    Public Function ConteoProductosDistribucion_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer, ByVal pSubConteo_id As Integer) As TRegSubConteoEncabezado
        Dim vCol As TRegSubConteoEncabezado = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProductoDistribucion As New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.Col.Emp_Id = pEmp_id
                vConteoProductoDistribucion.Col.Suc_Id = pSuc_id
                vConteoProductoDistribucion.Col.Bodega_Id = pBodega_id
                vConteoProductoDistribucion.Col.Tipo = pTipo
                vConteoProductoDistribucion.Col.Conteo_Id = pConteo_id
                vConteoProductoDistribucion.Col.SubConteo_Id = pSubConteo_id
                ' Col is returned only when ListKey finds the record; otherwise vCol stays
                ' Nothing.
                If vConteoProductoDistribucion.ListKey Then
                    vCol = vConteoProductoDistribucion.Col
                End If
            End If
        Catch ex As Exception
            ' Exceptions are absorbed and reported only as Nothing, with no message, so a missing
            ' record, an invalid connection and an error all look the same to the caller.
            vCol = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vCol
    End Function
    ''' <summary>
    ''' Lists distribution sub-counts by passing the caller's ParamFilter unchanged to
    ''' TConteoProductoDistribucion.List.
    ''' </summary>
    Public Function ConteoProductosDistribucion_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProductoDistribucion As WELVAVEX.Inventario.TConteoProductoDistribucion = New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)

                If vConteoProductoDistribucion.List(pParam) Then
                    vDs = vConteoProductoDistribucion.Data
                Else
                    ' Unlike the TConteoProducto list methods above, a False result here becomes
                    ' an error DataSet carrying MSG_Error rather than Nothing.
                    vDs = GenereDSError(vConteoProductoDistribucion.MSG_Error)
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
    ''' <summary>
    ''' Loads distribution data for a count on behalf of a user; the user id goes into Col.Usuario
    ''' along with the five key fields.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Cargar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer, ByVal pUsuario_id As Integer) As DataSet
        Dim vDs As DataSet = Nothing
        Try
            ' There is no Else, so an invalid connection returns Nothing, while a False from
            ' Cargar returns an error DataSet with its MSG_Error.
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProductoDistribucion As New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.Col.Emp_Id = pEmp_id
                vConteoProductoDistribucion.Col.Suc_Id = pSuc_id
                vConteoProductoDistribucion.Col.Bodega_Id = pBodega_id
                vConteoProductoDistribucion.Col.Tipo = pTipo
                vConteoProductoDistribucion.Col.Conteo_Id = pConteo_id
                vConteoProductoDistribucion.Col.Usuario = pUsuario_id
                If vConteoProductoDistribucion.Cargar Then
                    vDs = vConteoProductoDistribucion.Data
                Else
                    vDs = GenereDSError(vConteoProductoDistribucion.MSG_Error)
                End If
            End If
        Catch ex As Exception
            vDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vDs
    End Function
    ''' <summary>
    ''' Inserts a distribution sub-count from a DataSet assigned to Data, and on success returns
    ''' "ID:" followed by the SubConteo_Id.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim vMsgError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProductoDistribucion As WELVAVEX.Inventario.TConteoProductoDistribucion = New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.Data = pDatos
                If vConteoProductoDistribucion.Insert Then
                    ' SubConteo_Id is read from Col after Insert, so the value is whatever Insert
                    ' leaves in Col; for example, SubConteo_Id 15 returns "ID:15". Callers tell
                    ' success from an error only by this prefix and must strip it to get the
                    ' number.
                    vMsgError = "ID:" & vConteoProductoDistribucion.Col.SubConteo_Id
                Else
                    vMsgError = vConteoProductoDistribucion.MSG_Error
                End If
            Else
                ' This invalid-connection text has no accents, unlike the text in the
                ' TConteoProducto methods, so callers matching on it must expect both spellings.
                vMsgError = "Conexion invalida!"
            End If
        Catch ex As Exception
            vMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsgError
    End Function
    ''' <summary>
    ''' Saves the detail changes supplied in the DataSet through Guardar_Cambios_Detalle and returns
    ''' "" on success.
    ''' </summary>
    Public Function ConteoProductosDistribucion_GuardarDetalle(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim vMsgError As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProductoDistribucion As WELVAVEX.Inventario.TConteoProductoDistribucion = New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.Data = pDatos
                If Not vConteoProductoDistribucion.Guardar_Cambios_Detalle Then
                    vMsgError = vConteoProductoDistribucion.MSG_Error
                End If
            Else
                vMsgError = "Conexion invalida!"
            End If
        Catch ex As Exception
            vMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMsgError
    End Function
    ''' <summary>
    ''' Saves a distribution for a whole count and user. Like Insert, it returns "ID:" plus the
    ''' SubConteo_Id read from Col after GuardarPorConteo (for example "ID:3"), or the error text.
    ''' </summary>
    Public Function ConteoProductosDistribucion_GuardarPorConteo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer, ByVal pUsuario_id As Integer) As String
        Dim vMSG As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim vConteoProductoDistribucion As New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.Col.Emp_Id = pEmp_id
                vConteoProductoDistribucion.Col.Suc_Id = pSuc_id
                vConteoProductoDistribucion.Col.Bodega_Id = pBodega_id
                vConteoProductoDistribucion.Col.Tipo = pTipo
                vConteoProductoDistribucion.Col.Conteo_Id = pConteo_id
                vConteoProductoDistribucion.Col.Usuario = pUsuario_id
                If vConteoProductoDistribucion.GuardarPorConteo Then
                    vMSG = "ID:" & vConteoProductoDistribucion.Col.SubConteo_Id
                Else
                    vMSG = vConteoProductoDistribucion.MSG_Error
                End If
            Else
                vMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG
    End Function
    ''' <summary>
    ''' Modifies one sub-count detail row. The record is placed in ColDetalle rather than Col, and
    ''' Modify_Detail works from it; returns "" on success.
    ''' </summary>
    Public Function ConteoProductosDistribucion_Modify_Detail(ByVal pConexion As String, ByVal pDatos As TRegSubConteoDetalle) As String
        Dim vMSG As String = ""
        Try
            If ValidarConexion(pConexion) Then
                Dim vConteoProductoDistribucion As WELVAVEX.Inventario.TConteoProductoDistribucion = New WELVAVEX.Inventario.TConteoProductoDistribucion(_Transaccion.Conexion)
                vConteoProductoDistribucion.ColDetalle = pDatos
                ' The empty True branch leaves vMSG as "", the success signal for this method.
                If vConteoProductoDistribucion.Modify_Detail Then
                Else
                    vMSG = vConteoProductoDistribucion.MSG_Error
                End If
            Else
                vMSG = "Conexión inválida!"
            End If
        Catch ex As Exception
            vMSG = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return vMSG
    End Function

End Class
