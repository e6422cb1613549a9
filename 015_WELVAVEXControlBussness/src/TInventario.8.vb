' Exposes inventory-count and cash-register operations as methods on TInventario. Each method
' checks the pConexion value with ValidarConexion, builds a new business object on the shared
' _Transaccion.Conexion, loads key fields into its Col or ColDetalle record, and calls one
' operation. Results come back in one of three shapes: a record (Col or ColDetalle, or Nothing on
' any failure), a DataSet (the object's Data, or an error DataSet from GenereDSError), or a String
' that is empty on success and holds MSG_Error or an exception message otherwise. Every method
' closes _Transaccion.Conexion in its Finally block and keeps no object between calls, so each
' call stands on its own. Every method catches its exceptions and turns them into its failure
' value rather than rethrowing.
Imports WELVAVEX.AccesoTablas
Imports Newtonsoft.Json

Partial Public Class TInventario
    Inherits WELVAVEX.ControlBussness.TControlBusiness
#Region "Cajas"
    ''' <summary>
    ''' Loads one cash-register closing by its four-part key: company, branch, register and closing.
    ''' The TOperacionCaja record itself is returned when ListKey succeeds. A failed lookup, an
    ''' invalid connection and an exception all give Nothing, so callers cannot tell these cases
    ''' apart.
    ''' </summary>
    Public Function OperacionCaja_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                         ByVal pCaja_id As Integer, ByVal pCierre_id As Integer) As WELVAVEX.AccesoTablas.TRegCajaCierre
        Dim oResult As WELVAVEX.AccesoTablas.TRegCajaCierre = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oOpercaja As New WELVAVEX.Facturacion.TOperacionCaja(Me._Transaccion.Conexion)

                oOpercaja.Col.Emp_id = pEmp_id
                oOpercaja.Col.Suc_id = pSuc_id
                oOpercaja.Col.Caja_id = pCaja_id
                oOpercaja.Col.Cierre_id = pCierre_id

                ' ListKey works from the key already placed in Col, so the four assignments above
                ' must come first.
                If oOpercaja.ListKey Then
                    oResult = oOpercaja.Col
                End If
            End If
        Catch ex As Exception
            ' The exception text is dropped here; the caller sees only Nothing.
            oResult = Nothing
        Finally
            ' This runs on every path, including an invalid connection, so the connection is
            ' closed even when nothing was read.
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Lists cash withdrawals that match pParam. Unlike the ListKey methods, this never returns
    ''' Nothing. A List failure, an invalid connection and an exception each become an error DataSet
    ''' from GenereDSError, so callers must inspect the DataSet contents rather than test for
    ''' Nothing.
    ''' </summary>
    Public Function RetiroCaja_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                ' Both withdrawal methods construct TRetiroCaja with 2 as the second argument, so
                ' keep them matched if that argument changes.
                Dim oRetiroCaja As New WELVAVEX.Facturacion.TRetiroCaja(Me._Transaccion.Conexion, 2)
                If oRetiroCaja.List(pParam) Then
                    oResult = oRetiroCaja.Data
                Else
                    oResult = Me.GenereDSError(oRetiroCaja.MSG_Error)
                End If
            Else
                ' This message is spelled differently from the other connection messages in this
                ' class ("Conexion invalida!", "Conexión inválida!"). A caller that matches on
                ' message text must accept each form.
                oResult = Me.GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Follows the same pattern as OperacionCaja_ListKey but adds a fifth key part, pRetiro_id,
    ''' which selects one withdrawal within a closing. It returns Nothing on any failure.
    ''' </summary>
    Public Function RetiroCaja_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, _
                                         ByVal pCaja_id As Integer, ByVal pCierre_id As Integer, ByVal pRetiro_id As Integer) As WELVAVEX.AccesoTablas.TRegCajaRetiro
        Dim oResult As WELVAVEX.AccesoTablas.TRegCajaRetiro = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oRetiroCaja As New WELVAVEX.Facturacion.TRetiroCaja(Me._Transaccion.Conexion, 2)

                oRetiroCaja.Col.Emp_id = pEmp_id
                oRetiroCaja.Col.Suc_id = pSuc_id
                oRetiroCaja.Col.Caja_id = pCaja_id
                oRetiroCaja.Col.Cierre_id = pCierre_id
                oRetiroCaja.Col.Retiro_id = pRetiro_id

                If oRetiroCaja.ListKey Then
                    oResult = oRetiroCaja.Col
                End If
            End If
        Catch ex As Exception
            oResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

#End Region
#Region "Conteo de Producto"


    ''' <summary>
    ''' Saves edited count detail rows carried in pDatos and passes pUsuarioId straight to the save.
    ''' It returns an empty string on success, otherwise MSG_Error or the exception message.
    ''' </summary>
    Public Function ConteoProductos_Guardar_Cambios_Detalle(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pUsuarioId As Integer) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                ' The rows reach Guardar_Cambios_Detalle through Data, because that call receives
                ' only the user id. This assignment must therefore come before it.
                oBMD.Data = pDatos
                If Not oBMD.Guardar_Cambios_Detalle(pUsuarioId) Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexion invalida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Checks whether the count with this five-part key exists (company, branch, warehouse, type,
    ''' count id). An invalid connection or an exception gives False, the same answer as a missing
    ''' count.
    ''' </summary>
    Public Function ConteoProductos_Existe(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As Boolean
        Dim oResult As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)

                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id

                oResult = oBMD.Existe
            End If
        Catch ex As Exception
            oResult = False
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' This follows the same key as ConteoProductos_Existe, but asks Existe_Sin_Aplicar instead. A
    ''' failed check or an exception gives True, as if a count were pending.
    ''' </summary>
    Public Function ConteoProductos_Existe_Sin_Aplicar(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As Boolean
        Dim oResult As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)

                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id

                ' Worked cases: if Existe_Sin_Aplicar returns True, the result is True. If it
                ' returns False and MSG_Error is empty, the result is False. If it returns False
                ' and MSG_Error is set, the result is True, so an error in the check is treated
                ' like a pending count. An invalid connection skips this line and keeps the
                ' starting False.
                oResult = oBMD.Existe_Sin_Aplicar OrElse oBMD.MSG_Error <> ""
            End If
        Catch ex As Exception
            oResult = True
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Reads one count header by the same five-part key used by Existe and Remove. It returns the
    ''' filled Col, or Nothing after a failed lookup, an invalid connection or an exception.
    ''' </summary>
    Public Function ConteoProductos_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As WELVAVEX.AccesoTablas.TRegConteoProducto
        Dim oResultado As WELVAVEX.AccesoTablas.TRegConteoProducto = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id
                If oBMD.ListKey Then
                    oResultado = oBMD.Col
                End If
            End If
        Catch ex As Exception
            oResultado = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResultado
    End Function

    ''' <summary>
    ''' Lists count headers selected by pParam. Like RetiroCaja_List, it turns every failure into a
    ''' GenereDSError DataSet instead of Nothing.
    ''' </summary>
    Public Function ConteoProductos_List(ByVal pConexion As String, ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                If oBMD.List(pParam) Then
                    oResult = oBMD.Data
                Else
                    oResult = Me.GenereDSError(oBMD.MSG_Error)
                End If
            Else
                oResult = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Records a scan of one article against a count. The key goes into ColDetalle rather than Col,
    ''' with pArt_id as Articulo_id. When Scaneo succeeds, the same ColDetalle instance is returned,
    ''' so anything Scaneo writes into it reaches the caller; otherwise the result is Nothing.
    ''' </summary>
    Public Function ConteoProductos_Scaneo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer, ByVal pArt_id As String) As WELVAVEX.AccesoTablas.TRegConteoProductoDetalle
        Dim oResult As WELVAVEX.AccesoTablas.TRegConteoProductoDetalle = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.ColDetalle.Emp_id = pEmp_id
                oBMD.ColDetalle.Suc_id = pSuc_id
                oBMD.ColDetalle.Bodega_id = pBodega_id
                oBMD.ColDetalle.Tipo = pTipo
                oBMD.ColDetalle.Conteo_id = pConteo_id
                oBMD.ColDetalle.Articulo_id = pArt_id
                If oBMD.Scaneo Then
                    oResult = oBMD.ColDetalle
                End If
            End If
        Catch ex As Exception
            oResult = Nothing
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Applies a count described by the full record pDatos, which replaces Col entirely, so every
    ''' key field comes from the caller's record.
    ''' </summary>
    Public Function ConteoProductos_Aplicar(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoProducto) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col = pDatos
                oBMD.Aplicar()
                ' Any value Aplicar returns is not read. Success is judged only by MSG_Error, so
                ' an empty string here means the count was applied without an error message.
                oResult = oBMD.MSG_Error
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Gets print data for one count. A False from Imprimir and an invalid connection both return
    ''' Nothing, while an exception returns an error DataSet. Callers therefore need to handle both
    ''' Nothing and an error DataSet.
    ''' </summary>
    Public Function ConteoProductos_Imprimir(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id
                If oBMD.Imprimir Then
                    oResult = oBMD.Data
                End If
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Counts records for a company and branch, filtered by pTipo, pEstado and pFecha, which are
    ''' all passed on unchanged as strings. Only Emp_id and Suc_id are set on Col.
    ''' </summary>
    Public Function ConteoProductos_ContarRegistros(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSucId As Integer, _
                        ByVal pTipo As String, _
                        ByVal pEstado As String, _
                        ByVal pFecha As String) As Integer
        Dim _Result As Integer = 0

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)

                oBMD.Col.Emp_id = pEmpId
                oBMD.Col.Suc_id = pSucId

                ' An invalid connection or an exception leaves 0, which looks the same as a filter
                ' that matched no rows.
                _Result = oBMD.ContarRegistros(pTipo, pEstado, pFecha)

            Else
                _Result = 0
            End If
        Catch ex As Exception
            _Result = 0
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return _Result
    End Function
    ''' <summary>
    ''' Lists counts for a company and branch with the given state between two dates. A False from
    ''' ListaXFechas leaves Nothing, while an invalid connection or an exception gives an error
    ''' DataSet.
    ''' </summary>
    Public Function ConteoProductos_ListaXFechas(ByVal pConexion As String, _
                        ByVal pEmpId As Integer, _
                        ByVal pSucId As Integer, _
                        ByVal pEstado As String, _
                        ByVal pFechaDesde As Date, _
                        ByVal pFechaHasta As Date) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmpId
                oBMD.Col.Suc_id = pSucId
                If oBMD.ListaXFechas(pEstado, pFechaDesde, pFechaHasta) Then
                    oResult = oBMD.Data
                End If
            Else
                oResult = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Works like ConteoProductos_ListaXFechas with a pTipo filter added ahead of the state, and
    ''' calls ListaXFechasxEstado instead.
    ''' </summary>
    Public Function ConteoProductos_ListaXFechasXEstado(ByVal pConexion As String, _
                        ByVal pEmpId As Integer, _
                        ByVal pSucId As Integer, _
                        ByVal pTipo As String, _
                        ByVal pEstado As String, _
                        ByVal pFechaDesde As Date, _
                        ByVal pFechaHasta As Date) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmpId
                oBMD.Col.Suc_id = pSucId
                If oBMD.ListaXFechasxEstado(pTipo, pEstado, pFechaDesde, pFechaHasta) Then
                    oResult = oBMD.Data
                End If
            Else
                oResult = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Updates one count detail row from pDatos, which replaces ColDetalle as a whole. It returns
    ''' an empty string on success, otherwise the error text.
    ''' </summary>
    Public Function ConteoProductos_Modify_Detail(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoProductoDetalle) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.ColDetalle = pDatos
                If Not oBMD.Modify_Detail Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' The same wrapper as ConteoProductos_Modify_Detail, except that it calls
    ''' Modify_Detail_Mas_Uno on the detail record.
    ''' </summary>
    Public Function ConteoProductos_Modify_Detail_Mas_Uno(ByVal pConexion As String, ByVal pDatos As WELVAVEX.AccesoTablas.TRegConteoProductoDetalle) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.ColDetalle = pDatos
                If Not oBMD.Modify_Detail_Mas_Uno Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Removes the count with this five-part key and returns an empty string on success, otherwise
    ''' the error text.
    ''' </summary>
    Public Function ConteoProductos_Remove(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)

                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id

                If Not oBMD.Remove Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexion invalida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function
    ''' <summary>
    ''' Runs a physical count from the pXML string. The returned string has two meanings: on success
    ''' it is Col.Conteo_id converted with CStr (for example, 57 gives "57"), and on failure it is
    ''' an error message. Callers must tell the two apart by content.
    ''' </summary>
    Public Function ConteoProductos_Toma_Fisica(ByVal pConexion As String, ByVal pXML As String) As String
        Dim oResult As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                If Not oBMD.Toma_Fisica(pXML) Then
                    oResult = oBMD.MSG_Error
                Else
                    ' Col is read after Toma_Fisica returns, and no key was set on it beforehand,
                    ' so this id is whatever Toma_Fisica left there.
                    oResult = CStr(oBMD.Col.Conteo_id)
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Follows the same flow and result rules as ConteoProductos_Imprimir, but calls
    ''' Imprimir_Conteo_General.
    ''' </summary>
    Public Function ConteoProductos_Imprimir_Conteo_General(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBodega_id As Integer, ByVal pTipo As Integer, ByVal pConteo_id As Integer) As DataSet
        Dim oResult As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_id
                oBMD.Col.Suc_id = pSuc_id
                oBMD.Col.Bodega_id = pBodega_id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Conteo_id = pConteo_id
                If oBMD.Imprimir_Conteo_General Then
                    oResult = oBMD.Data
                End If
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Reads the state of a count. pBodega is optional; leaving it out writes 0 into Bodega_id
    ''' rather than leaving that field untouched. A False from Conteo_ObtenerEstado gives Nothing,
    ''' while an invalid connection or an exception gives an error DataSet.
    ''' </summary>
    Public Function Conteo_ObtenerEstado(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, _
                                           Optional pBodega As Integer = 0) As DataSet

        Dim oResult As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmpId
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Bodega_id = pBodega
                If oBMD.Conteo_ObtenerEstado Then
                    oResult = oBMD.Data
                End If
            Else
                oResult = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Reads the user linked to applying a count, keyed only by company, branch and count id; Tipo
    ''' and Bodega_id are not set here.
    ''' </summary>
    Public Function Conteo_ObtenerUsuarioAplica(ByVal pConexion As String, ByVal pEmpId As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer) As DataSet

        Dim oResult As DataSet = Nothing

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmpId
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                If oBMD.Conteo_ObtenerUsuarioAplica Then
                    oResult = oBMD.Data
                End If
            Else
                oResult = Me.GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oResult = Me.GenereDSError(ex.Message)
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult

    End Function

    ''' <summary>
    ''' Updates one article's quantity within a count, passing pCantidad and pEfecto straight to
    ''' Conteo_WebUpdate. This overload does not set Col.Bodega_id, so that field keeps whatever
    ''' value it had when the object was built. An empty string means success.
    ''' </summary>
    Public Function Conteo_WebUpdate(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, ByVal pArticulo_Id As String,
                                ByVal pCantidad As Double, ByVal pEfecto As String) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo

                If oBMD.Conteo_WebUpdate(pArticulo_Id, pCantidad, pEfecto) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' A variant of Conteo_WebUpdate that also sets Bodega_id and supplies rows through Data along
    ''' with a user id.
    ''' </summary>
    Public Function Conteo_WebUpdateTF(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, ByVal pArticulo_Id As String,
                               ByVal pCantidad As Double, ByVal pEfecto As String, ByVal pBodega As Integer, ByVal pDatos As DataSet, ByVal pUsuarioId As Integer) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Bodega_id = pBodega

                ' This assignment must come before Conteo_WebUpdateTF, because that call receives
                ' only the article, quantity, effect and user and must find the rows in Data.
                oBMD.Data = pDatos

                If oBMD.Conteo_WebUpdateTF(pArticulo_Id, pCantidad, pEfecto, pUsuarioId) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' Updates lot detail for one article of a count from the rows in pDatos. Unlike
    ''' Conteo_WebUpdateTF, it sends no quantity or effect, only the article and the user.
    ''' </summary>
    Public Function Conteo_Actualiza_Detalle_Lote(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, ByVal pArticulo_Id As String, ByVal pBodega As Integer,
                                ByVal pDatos As DataSet, ByVal pUsuarioId As Integer) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Bodega_id = pBodega
                oBMD.Data = pDatos

                If oBMD.Conteo_Actualiza_Detalle_Lote(pArticulo_Id, pUsuarioId) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' Follows the same pattern but uses TConteoEntrada instead of TConteoProducto. Its key is
    ''' different: the type goes into Conteo_Tipo, a document number goes into Conteo_Documento, and
    ''' there is no warehouse field to set.
    ''' </summary>
    Public Function ConteoEntrada_Actualiza_Detalle_Lote(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTipo As Integer, ByVal pConteoDocumento As Integer, ByVal pConteo_Id As Integer, ByVal pArticulo_Id As String,
                                ByVal pDatos As DataSet, ByVal pUsuarioId As Integer) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoEntrada(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_Tipo = pTipo
                oBMD.Col.Conteo_Documento = pConteoDocumento
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Data = pDatos

                ' As in the other lot update, the rows reach this call only through Data, which
                ' was set just above.
                If oBMD.ConteoEntrada_Actualiza_Detalle_Lote(pArticulo_Id, pUsuarioId) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function

    ''' <summary>
    ''' This shares its first eight parameters with the overload above. Unlike that one, it writes
    ''' pBodega into Col.Bodega_id.
    ''' </summary>
    Public Function Conteo_WebUpdate(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, ByVal pArticulo_Id As String,
                                ByVal pCantidad As Double, ByVal pEfecto As String, ByVal pBodega As Integer) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo
                ' Both overloads end in the same three-argument Conteo_WebUpdate call, so the
                ' warehouse can reach it only through Col.
                oBMD.Col.Bodega_id = pBodega

                If oBMD.Conteo_WebUpdate(pArticulo_Id, pCantidad, pEfecto) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function
    ''' <summary>
    ''' Passes the company and article straight to ValidarArticuloEquivalente and returns its
    ''' string; no key fields are set on Col. An invalid connection returns an empty string and an
    ''' exception returns its message, so an empty result alone does not show that the check ran.
    ''' </summary>
    Public Function Conteo_ValidarArticuloEquivalente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pArticulo_Id As String) As String
        Dim _Result As String = String.Empty
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                _Result = oBMD.ValidarArticuloEquivalente(pEmp_Id, pArticulo_Id)
            End If
        Catch ex As Exception
            _Result = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try
        Return _Result
    End Function
    ''' <summary>
    ''' Deletes one article's detail from a count, keyed by company, branch, count id, type and
    ''' warehouse plus pArticulo_Id. It returns an empty string on success, otherwise the error
    ''' text.
    ''' </summary>
    Public Function Conteo_Borrar_Detalle(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pConteo_Id As Integer, ByVal pTipo As Integer, ByVal pArticulo_Id As String, ByVal pBodega As Integer) As String
        Dim oResult As String = String.Empty

        Try
            If Me.ValidarConexion(pConexion) Then
                Dim oBMD As New WELVAVEX.Inventario.TConteoProducto(Me._Transaccion.Conexion)
                oBMD.Col.Emp_id = pEmp_Id
                oBMD.Col.Suc_id = pSuc_Id
                oBMD.Col.Conteo_id = pConteo_Id
                oBMD.Col.Tipo = pTipo
                oBMD.Col.Bodega_id = pBodega

                If oBMD.Borrar_Detalle(pArticulo_Id) = False Then
                    oResult = oBMD.MSG_Error
                End If
            Else
                oResult = "Conexión inválida!"
            End If
        Catch ex As Exception
            oResult = ex.Message
        Finally
            Me._Transaccion.Conexion.Close()
        End Try

        Return oResult
    End Function

#End Region


End Class
