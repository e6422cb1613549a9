' Exposes dispatch operations as call-per-operation wrappers around TDespacho. Each public
' function first checks the connection string with ValidarConexion, then builds a TDespacho on the
' shared _Transaccion.Conexion, copies the key fields into its Col record, runs one operation and
' turns its boolean result and MSG_Error into a return value. The return conventions differ by
' method. String methods give "" on success or an error text. DataSet methods usually give the
' data or a GenereDSError dataset. Record methods give an object or Nothing. Every method closes
' _Transaccion.Conexion in its Finally block, whether the call succeeds, fails or throws, so no
' call can rely on the connection staying open for the next.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Facturacion

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Despacho"

    ''' <summary>
    ''' Applies a sub-order dispatch, then reprints a return document and returns its invoice
    ''' record. The reprint uses the first row that TDespacho.Data holds afterwards: its company,
    ''' document type, branch, register and invoice id. There are four outcomes. A failed apply
    ''' gives a record carrying only MSG_Error. A successful apply with no data gives a blank
    ''' record. A failed reprint, an exception or an invalid connection gives Nothing. Callers must
    ''' therefore check for Nothing before reading MSG_Error.
    ''' </summary>
    Public Function Despacho_Aplicar(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_id As Integer, pSubDocNC As Integer) As TRegFactura
        ' Starts as a non-null empty record, so a successful apply that produces no rows returns
        ' this blank instance rather than Nothing.
        Dim resultado As New TRegFactura()
        Try
            If ValidarConexion(pConexion) Then
                ' This inner Try turns any exception raised while applying or reprinting into
                ' Nothing, so the outer Catch only sees failures from ValidarConexion itself.
                Try
                    Dim item As DataRow
                    Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                    Despacho.Col.Emp_Id = pEmp_Id
                    Despacho.Col.CEDI_Id = pCedi_Id
                    Despacho.Col.Suc_Id = pSuc_Id
                    Despacho.Col.Pedido_Id = pPedido_Id
                    Despacho.Col.SubPedido_Id = pSubPedido_Id
                    Despacho.Col.Usuario_Aplica = pUsuario_id
                    ' pSubDocNC is passed straight to Aplicar. When Aplicar returns False, its
                    ' error text travels back inside the record and no reprint is attempted.
                    If Despacho.Aplicar(pSubDocNC) = False Then
                        resultado.MSG_Error = Despacho.MSG_Error
                    Else
                        ' Both checks are needed. Data may be Nothing, or it may hold a table with
                        ' no rows, and in either case the blank record from the start is returned.
                        If IsNothing(Despacho.Data) = False Then
                            If Despacho.Data.Tables(0).Rows.Count > 0 Then
                                ' Only the first row is read to identify the document to reprint.
                                item = Despacho.Data.Tables(0).Rows(0)
                                Dim oDevolucion As New WELVAVEX.Facturacion.TDevolucion(_Transaccion.Conexion)
                                ' The row values are assigned to Col by column name. A missing
                                ' column throws, and the inner Catch converts that into a Nothing
                                ' result.
                                oDevolucion.Col.Emp_Id = item("Emp_id")
                                oDevolucion.Col.TipoDoc_id = item("Tipodoc_id")
                                oDevolucion.Col.Suc_Id = item("Suc_id")
                                oDevolucion.Col.Caja_Id = item("Caja_id")
                                oDevolucion.Col.Factura_Id = item("Factura_id")
                                ' When ReImprimir succeeds, the result is replaced by the record
                                ' held in oDevolucion.RegFactura, not by the instance created at
                                ' the start.
                                If oDevolucion.ReImprimir Then
                                    resultado = oDevolucion.RegFactura
                                Else
                                    resultado = Nothing
                                End If
                            End If
                        End If
                    End If
                Catch ex As Exception
                    resultado = Nothing
                End Try

            Else
                resultado = Nothing
            End If
        Catch ex As Exception
            resultado = Nothing
        Finally
            ' Runs even when ValidarConexion returned False, so the connection is closed on every
            ' path.
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Looks up one article inside the dispatch identified by company, distribution centre, branch,
    ''' order and sub-order. The result is whatever Consultar_Articulo_En_Despacho returns. An
    ''' invalid connection or an exception also yields Nothing, so a Nothing result does not tell
    ''' "not found" apart from an error.
    ''' </summary>
    Public Function Despacho_Consultar_Articulo(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubpedido_Id As Integer, pArticulo_Id As String) As TRegDespachoDetalle
        Dim resultado As TRegDespachoDetalle = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_Id
                oDespacho.Col.CEDI_Id = pCedi_Id
                oDespacho.Col.Suc_Id = pSuc_Id
                oDespacho.Col.Pedido_Id = pPedido_Id
                oDespacho.Col.SubPedido_Id = pSubpedido_Id
                resultado = oDespacho.Consultar_Articulo_En_Despacho(pArticulo_Id)
            End If

        Catch ex As Exception
            resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Lists dispatches for a company and branch between two dates. Only Emp_Id and Suc_Id are set
    ''' on Col; the distribution centre is not used here. pCadena_Id defaults to 0 and is passed
    ''' through unchanged. Every failure path returns a DataSet built by GenereDSError, so callers
    ''' always receive a DataSet.
    ''' </summary>
    Public Function Despacho_Lista_x_Fechas(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pFecha_Inicial As Date, pFecha_Final As Date, Optional pCadena_Id As Integer = 0) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_Id
                oDespacho.Col.Suc_Id = pSuc_Id
                If oDespacho.ListaXFechas(pFecha_Inicial, pFecha_Final, pCadena_Id) = True Then
                    resultado = oDespacho.Data
                Else
                    resultado = GenereDSError(oDespacho.MSG_Error())
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Returns the print data for one sub-order. If the connection is invalid or Imprimir returns
    ''' False, the result stays Nothing and MSG_Error is discarded. Only an exception produces an
    ''' error DataSet.
    ''' </summary>
    Public Function Despacho_Imprimir(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubpedido_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_Id
                oDespacho.Col.Suc_Id = pSuc_Id
                oDespacho.Col.CEDI_Id = pCedi_Id
                oDespacho.Col.Pedido_Id = pPedido_Id
                oDespacho.Col.SubPedido_Id = pSubpedido_Id

                If oDespacho.Imprimir() = True Then
                    resultado = oDespacho.Data()
                End If

            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Activates a sub-order dispatch and records the activating user in Col.Usuario_Activa.
    ''' Returns "" on success, MSG_Error when Activar fails, a fixed message for an invalid
    ''' connection, or the exception text.
    ''' </summary>
    Public Function Despacho_Activar(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_Activa As Integer) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim Despachos As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                Despachos.Col.Emp_Id = pEmp_Id
                Despachos.Col.CEDI_Id = pCedi_Id
                Despachos.Col.Suc_Id = pSuc_Id
                Despachos.Col.Pedido_Id = pPedido_Id
                Despachos.Col.SubPedido_Id = pSubPedido_Id
                Despachos.Col.Usuario_Activa = pUsuario_Activa
                If Despachos.Activar() = False Then
                    resultado = Despachos.MSG_Error()
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Marks a sub-order as not to be dispatched. The user id goes to NoDespachar as an argument
    ''' rather than through Col. Uses the same "" for success convention as Despacho_Activar.
    ''' </summary>
    Public Function Despacho_NODesp_Documento(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubPedido_Id As Integer, pUsuario_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oNodespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oNodespacho.Col.Emp_Id = pEmp_Id
                oNodespacho.Col.CEDI_Id = pCedi_Id
                oNodespacho.Col.Suc_Id = pSuc_Id
                oNodespacho.Col.Pedido_Id = pPedido_Id
                oNodespacho.Col.SubPedido_Id = pSubPedido_Id
                If oNodespacho.NoDespachar(pUsuario_Id) = False Then
                    resultado = oNodespacho.MSG_Error()
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Lists sub-orders using the caller's filter and distribution centre. No Col keys are set, so
    ''' everything needed for the query must come from pParam and pCedi_id.
    ''' </summary>
    Public Function Despacho_ListaSubpedidos(pConexion As String, pParam As ParamFilter, pCedi_id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.ListadoSubpedidos(pParam, pCedi_id) = True Then
                    resultado = oDespacho.Data
                Else
                    resultado = GenereDSError(oDespacho.MSG_Error())
                End If
            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Returns the same Col record that was loaded with the five keys, in whatever state
    ''' ListaDetalleSubPedido leaves it. Gives Nothing when that call returns False, when the
    ''' connection is invalid, or on an exception.
    ''' </summary>
    Public Function Despacho_ListaDetalleSubPedido(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pPedido_id As Integer, pSubpedido As Integer) As TRegDespacho
        Dim resutado As TRegDespacho = Nothing
        Try
            If ValidarConexion(pConexion) Then
                Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                Despacho.Col.Emp_Id = pEmp_id
                Despacho.Col.CEDI_Id = pCedi_id
                Despacho.Col.Suc_Id = pSuc_id
                Despacho.Col.Pedido_Id = pPedido_id
                Despacho.Col.SubPedido_Id = pSubpedido
                If Despacho.ListaDetalleSubPedido() Then
                    resutado = Despacho.Col
                End If
            End If
        Catch ex As Exception
            resutado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return resutado
    End Function

    ''' <summary>
    ''' Redistributes dispatch lines supplied as a DataSet. pDs is placed in Despacho.Data as the
    ''' operation's input before the call. psubPedidoDestino is passed on by reference, so a value
    ''' AplicaRedistribucion writes to it reaches the caller if that parameter is also ByRef.
    ''' Returns "" on success.
    ''' </summary>
    Public Function Despacho_AplicarRedistribucion(pConexion As String, pDs As DataSet, pUsuario_id As Integer, ByRef psubPedidoDestino As Integer) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then

                Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                Despacho.Data = pDs

                If Not Despacho.AplicaRedistribucion(pUsuario_id, psubPedidoDestino) Then
                    resultado = Despacho.MSG_Error
                End If

            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Queries the invoicing queue for one register in a date range. The keys go to
    ''' Consultar_Cola_Facturacion as arguments, not through Col. Failures come back as error
    ''' DataSets.
    ''' </summary>
    Public Function Despacho_Consultar_Cola_Facturacion(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As Date, pHasta As Date) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If Despacho.Consultar_Cola_Facturacion(pEmp_id, pCedi_id, pCaja_Id, pDesde, pHasta) Then
                    resultado = Despacho.Data()
                Else
                    resultado = GenereDSError(Despacho.MSG_Error)
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Same queue query as Despacho_Consultar_Cola_Facturacion but without a date range, delegating
    ''' to the pending-only query of TDespacho.
    ''' </summary>
    Public Function Consultar_Cola_Facturacion_Pendientes(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If Despacho.Consultar_Cola_Facturacion_Pendientes(pEmp_id, pCedi_id, pCaja_Id) Then
                    resultado = Despacho.Data()
                Else
                    resultado = GenereDSError(Despacho.MSG_Error)
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Date-ranged counterpart of the pending query, delegating to the query for already-invoiced
    ''' entries.
    ''' </summary>
    Public Function Consultar_Cola_Facturacion_Facturado(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pCaja_Id As Integer, pDesde As Date, pHasta As Date) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim Despacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If Despacho.Consultar_Cola_Facturacion_Facturado(pEmp_id, pCedi_id, pCaja_Id, pDesde, pHasta) Then
                    resultado = Despacho.Data()
                Else
                    resultado = GenereDSError(Despacho.MSG_Error)
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Invoices an order. On success it returns every generated invoice, numbered "Fact. n de N",
    ''' with GranTotal set to the sum of their totals, and writes a summary comment back to the
    ''' dispatch. If a prefactura id is given, the comment is prefixed with that prefactura's
    ''' client. Any failure leaves Lista unset and puts the reason in msgError; this includes a
    ''' failed prefactura load after Facturar has already succeeded.
    ''' </summary>
    Public Function Despacho_Facturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pCaja_id As Integer, pPedido_id As Long, pPedido_Tipo As Tipo_Pedido, pPreFactura_id As Long, pCliente_id As Integer, pTipoDoc As Integer, pUsuario_id As Integer, pFormaPago As DataSet, pConsecutivo As Double, pNombreCliente As String, pRedondeo As Double, pCambioEfec As Double, pSubDoc As Integer, pTienePermisoSuperarLimiteCredito As Boolean) As TRegArrayFacturas
        Dim result As New TRegArrayFacturas
        Try
            ' confact accumulates the dispatch comment, and xConsecutivo accumulates the invoice
            ' totals for GranTotal.
            Dim confact As String = ""
            Dim xConsecutivo As Double = 0
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_id
                oDespacho.Col.CEDI_Id = pCedi_id
                oDespacho.Col.Suc_Id = pSuc_id
                oDespacho.Col.Pedido_Id = pPedido_id
                oDespacho.Col.Tipo = pPedido_Tipo
                oDespacho.Col.Cliente_Id = pCliente_id
                ' Example: prefactura 45 starts the comment as "Prefact: 45 , Fact: ".
                confact = "Prefact: " & pPreFactura_id & " , Fact: "
                If oDespacho.Facturar(pCaja_id, pPreFactura_id, pTipoDoc, pSubDoc, pUsuario_id, pFormaPago, pConsecutivo, pNombreCliente, pRedondeo, pCambioEfec, pTienePermisoSuperarLimiteCredito) Then
                    'si trae prefactura carga el nombre 
                    If pPreFactura_id > 0 Then
                        Dim oPrefact As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                        oPrefact.col.Emp_Id = pEmp_id
                        oPrefact.col.Suc_Id = pCedi_id
                        oPrefact.Col.Prefactura_Id = pPreFactura_id
                        ' ListKey returning False is raised as an exception, so the outer Catch
                        ' reports it in msgError and the invoice list is not filled.
                        If oPrefact.ListKey = False Then
                            Throw New Exception("Error al cargar la prefactura")
                        Else
                            confact = oPrefact.Col.Cliente & " " & confact
                        End If
                    End If

                    ' Sizes the array to match FacturasGeneradas. With zero invoices this is ReDim
                    ' to -1, which gives an empty array, and the loop below does not run.
                    ReDim result.Lista(oDespacho.FacturasGeneradas.Count - 1)
                    For i As Integer = 0 To oDespacho.FacturasGeneradas.Count - 1
                        ' The label is set on each generated invoice before it is copied into
                        ' result.Lista. With two invoices, the labels are "Fact. 1 de 2" and
                        ' "Fact. 2 de 2".
                        CType(oDespacho.FacturasGeneradas.Item(i), TRegFactura).NumeroFactura = "Fact. " & (i + 1) & " de " & oDespacho.FacturasGeneradas.Count
                        xConsecutivo += CType(oDespacho.FacturasGeneradas.Item(i), TRegFactura).Total()
                        result.Lista(i) = oDespacho.FacturasGeneradas.Item(i)
                        ' Continuing the example: invoices 101 and 102 with totals 30 and 20 give
                        ' GranTotal 50. The comment becomes "<client> Prefact: 45 , Fact: , 101,
                        ' 102".
                        confact += ", " & CType(oDespacho.FacturasGeneradas.Item(i), TRegFactura).Factura_Id.ToString()
                    Next
                    result.GranTotal = xConsecutivo
                    oDespacho.Col.Comentario = confact
                    ' The comment is saved only after all invoices have been listed, so it names
                    ' every one of them.
                    oDespacho.ActualizarComentario()
                Else
                    result.msgError = oDespacho.MSG_Error
                End If
            Else
                result.msgError = "Conexión Invalida"
            End If

        Catch ex As Exception

            result.msgError = ex.Message

        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Marks an order as not to be invoiced, keyed by company, distribution centre, branch and
    ''' order, with no sub-order. Returns "" on success or the error text.
    ''' </summary>
    Public Function Despacho_NoFacturar(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pSuc_id As Integer, pPedido_id As Long) As String
        Dim resultado As String = ""
        Try

            If ValidarConexion(pConexion) Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_id
                oDespacho.Col.CEDI_Id = pCedi_id
                oDespacho.Col.Suc_Id = pSuc_id
                oDespacho.Col.Pedido_Id = pPedido_id
                If Not oDespacho.NoFacturar() Then
                    resultado = oDespacho.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Delegates to Consultar_Estado_Factura with the consecutive number and invoice type passed as
    ''' arguments. Returns "" when that call reports True, otherwise MSG_Error.
    ''' </summary>
    Public Function Despacho_Actualizar_Estado_Factura(pConexion As String, pConsecutivo As Long, pTipoFactura As String, pEmp_Id As Integer, pSuc_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then

                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.Consultar_Estado_Factura(pEmp_Id, pSuc_Id, pConsecutivo, pTipoFactura) Then
                    resultado = ""
                Else
                    resultado = oDespacho.MSG_Error
                End If

            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Passes the user and the consecutive string through unchanged. Success is judged by the
    ''' string that Actualizar_Usuario_Auditoria returns being "". On any other value, the method
    ''' returns MSG_Error rather than that returned string.
    ''' </summary>
    Public Function Despacho_Actualizar_Usuario_Auditoria(pConexion As String, pUsuario_Id As Integer, pConsecutivos As String) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.Actualizar_Usuario_Auditoria(pUsuario_Id, pConsecutivos) = "" Then
                    resultado = ""
                Else
                    resultado = oDespacho.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Mirrors Despacho_Actualizar_Usuario_Auditoria for the counting user, with the same "" means
    ''' success test.
    ''' </summary>
    Public Function Despacho_Actualizar_Usuario_Conteo(pConexion As String, pUsuario_Id As Integer, pConsecutivos As String) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.Actualizar_Usuario_Conteo(pUsuario_Id, pConsecutivos) = "" Then
                    resultado = ""
                Else
                    resultado = oDespacho.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Runs the by-route dispatch query with the caller's filter. Returns Data on success, or an
    ''' error DataSet otherwise.
    ''' </summary>
    Public Function DespachoXRuta(pConexion As String, pParam As ParamFilter) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.DespachoXRuta(pParam) Then
                    resultado = oDespacho.Data
                Else
                    resultado = GenereDSError(oDespacho.MSG_Error)
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function
    ''' <summary>
    ''' Fetches order detail through the same filter-driven pattern as DespachoXRuta, with identical
    ''' error handling.
    ''' </summary>
    Public Function Obtener_Detalle_Pedido(pConexion As String, pParam As ParamFilter) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then

                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.Obtener_Detalle_Pedido(pParam) Then
                    resultado = oDespacho.Data
                Else
                    resultado = GenereDSError(oDespacho.MSG_Error)
                End If

            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Collects the sub-orders that a given automatic printer should print from a source queue. On
    ''' success, Lista receives SubPedidosXImprimir and Tipo is set to the literal "TRegDespacho".
    ''' Every failure leaves Lista unset and fills msgError instead.
    ''' </summary>
    Public Function Despacho_Impresor_Automatico(pConexion As String, pEmp_id As Integer, pCedi_id As Integer, pImpresor_Id As Integer, pCola_Origen As Integer) As TRegListaOf
        Dim resultado As New TRegListaOf
        Try
            If ValidarConexion(pConexion) Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                If oDespacho.Impresor_Automatico(pEmp_id, pCedi_id, pImpresor_Id, pCola_Origen) Then
                    resultado.Lista = oDespacho.SubPedidosXImprimir
                    resultado.Tipo = "TRegDespacho"
                Else
                    resultado.msgError = oDespacho.MSG_Error
                End If
            Else
                resultado.msgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function

    ''' <summary>
    ''' Sends the invoices in pDetalle by email. The company and branch keys are taken from
    ''' pParam.Empresa and pParam.Sucursal rather than from separate arguments. Returns "" on
    ''' success or the error text.
    ''' </summary>
    Public Function Despacho_Enviar_Factura_Email(pConexion As String, pDetalle As TRegArrayFacturas, pParam As ParamFilter, pPrefactura_Id As Integer) As String
        Dim resultado As String = ""
        Try
            If ValidarConexion(pConexion) = True Then

                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.col.Emp_Id = pParam.Empresa
                oDespacho.col.Suc_Id = pParam.Sucursal
                If oDespacho.Enviar_Factura_Email(pDetalle, pParam, pPrefactura_Id) = False Then
                    resultado = oDespacho.MSG_Error
                End If
            Else
                resultado = "Conexión inválida!"
            End If
        Catch ex As Exception
            resultado = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Returns the header data for one sub-order dispatch, identified by the five keys set on Col.
    ''' Failures come back as error DataSets.
    ''' </summary>
    Public Function Despacho_Lista_Encabezado(pConexion As String, pEmp_Id As Integer, pCedi_Id As Integer, pSuc_Id As Integer, pPedido_Id As Integer, pSubpedido_Id As Integer) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                oDespacho.Col.Emp_Id = pEmp_Id
                oDespacho.Col.CEDI_Id = pCedi_Id
                oDespacho.Col.Suc_Id = pSuc_Id
                oDespacho.Col.Pedido_Id = pPedido_Id
                oDespacho.Col.SubPedido_Id = pSubpedido_Id
                If oDespacho.ListaEncabezado() = True Then
                    resultado = oDespacho.Data
                Else
                    resultado = GenereDSError(oDespacho.MSG_Error())
                End If
            Else
                resultado = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return resultado
    End Function


    ''' <summary>
    ''' Returns whatever Retorna_Impuesto_Articulos produces for the prefactura, with no success
    ''' flag checked. An invalid connection leaves the result as Nothing, unlike sibling methods
    ''' that return an error DataSet. Only exceptions become GenereDSError.
    ''' </summary>
    Public Function Retorna_Impuesto_Articulos(pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pPrefactura_Id As Long) As DataSet
        Dim resultado As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim oDespacho As New WELVAVEX.CentroDistribucion.TDespacho(_Transaccion.Conexion)
                resultado = oDespacho.Retorna_Impuesto_Articulos(pEmp_Id, pSuc_Id, pPrefactura_Id)
            End If
        Catch ex As Exception
            resultado = GenereDSError(ex.Message)

        Finally
            _Transaccion.Conexion.Close()

        End Try
        Return resultado
    End Function

#End Region

End Class
