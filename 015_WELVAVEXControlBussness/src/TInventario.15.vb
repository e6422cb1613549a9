' Exposes inventory, billing and distribution operations as a service-facing layer: each public
' function checks the connection string with ValidarConexion, builds one data-access table object
' on the shared _Transaccion.Conexion, loads keys into its Col record or hands it a DataSet, and
' calls a single operation. The outcome becomes one of a few return shapes: an error string where
' "" means success (sometimes "ID:" plus a new key), a DataSet (data, Nothing, or one built by
' GenereDSError), a Boolean, or a record. No table object outlives a call. Every function closes
' the connection in its Finally block, so calls are independent and their order does not matter.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Inventario
Imports WELVAVEX.InterfazConta
Imports WELVAVEX.Precio
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Facturacion
Imports WELVAVEX.Dashboard
Imports WELVAVEX.FacturacionElectronica
Imports WELVAVEX.Compras
Imports WELVAVEX.Indicadores
Imports WELVAVEX.Reportes
Imports WELVAVEX.CentroDistribucion
Imports WELVAVEX.RECURSOS
Imports System.Data

Partial Public Class TInventario
    Inherits TControlBusiness

    ''' <summary>
    ''' Locks a prefactura for one user by loading company, branch, prefactura and user into Col,
    ''' then calling Bloquear_Prefactura. The result is "" on success. Otherwise it is the table's
    ''' MSG_Error, the fixed invalid-connection text, or the exception message, so callers must test
    ''' for an empty string rather than for a flag.
    ''' </summary>
    Public Function PrefacProforma_Bloquear(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer, ByVal pUsuario_Usa As Integer) As String
        Dim MSG_Error As String = ""
        Try
            ' ValidarConexion is the gate for every method in this class. When it returns False,
            ' no table object is created and only the fixed message goes back.
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Prefactura_Id = pPrefactura_Id
                Tabla.Col.Usuario_Usa = pUsuario_Usa

                If Not Tabla.Bloquear_Prefactura Then
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            ' The Finally block runs on success, on failed validation and after exceptions alike.
            ' That is why the connection is closed at the end of every method in this class.
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function
    ''' <summary>
    ''' Releases the lock that PrefacProforma_Bloquear sets. Only company, branch and prefactura id
    ''' are loaded into Col, and no user id is passed. The string result follows the same
    ''' convention: "" on success, or a message.
    ''' </summary>
    Public Function PrefacProforma_Desbloquear(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pPrefactura_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Prefactura_Id = pPrefactura_Id

                If Not Tabla.Desbloquear_Prefactura Then
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function


    ''' <summary>
    ''' Returns the locked prefacturas of one company, filtered only by Emp_Id. Every branch assigns
    ''' DS: table data on success, or an error DataSet from GenereDSError for a failed query, an
    ''' invalid connection or an exception. Callers therefore receive a DataSet-shaped answer on
    ''' each path.
    ''' </summary>
    Public Function PrefacProforma_Lista_Bloqueadas(ByVal pConexion As String, ByVal pEmp_Id As Integer) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id

                If Tabla.Listado_Prefacturas_Bloqueadas Then
                    DS = Tabla.Data
                Else
                    DS = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Loads one article for mobile pre-sale through TFacturaLinea. The keys go in as direct
    ''' arguments to Cargar_Articulo_Preventa_Movil, not through a Col record. Failures are reported
    ''' as an error DataSet, the same way as in PrefacProforma_Lista_Bloqueadas.
    ''' </summary>
    Public Function PrefacProforma_Cargar_Articulo(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBod_id As Integer, ByVal pArt_id As String, ByVal pCliente_id As Integer, ByVal pCategoria_Id As Integer) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Tabla.Cargar_Articulo_Preventa_Movil(pEmp_id, pSuc_id, pBod_id, pArt_id, pCliente_id, pCategoria_Id) Then
                    DS = Tabla.Data
                Else
                    DS = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Deletes the web prefactura identified by company, branch, user and client. Success leaves
    ''' the result as "". The Else branch only reassigns the value it already holds.
    ''' </summary>
    Public Function PrefacturaWeb_Delete(ByVal pConexion As String, ByVal Emp_Id As Integer, ByVal Suc_Id As Integer, ByVal Usuario_Id As Integer, ByVal Cliente_Id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                If Not Tabla.Delete_PrefacturaWeb(Emp_Id, Suc_Id, Usuario_Id, Cliente_Id) Then
                    MSG_Error = Tabla.MSG_Error
                Else
                    MSG_Error = ""
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Fetches the last article recorded on a web prefactura for a user and client pair, keyed
    ''' through Col. DS starts as a new DataSet, but each branch replaces it, so that initial empty
    ''' set is never returned.
    ''' </summary>
    Public Function PrefacProformaWeb_UltimoArticulo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer) As DataSet
        Dim DS As New DataSet
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.CentroDistribucion.TPrefacProforma(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Usuario_Id = pUsuario_Id
                Tabla.Col.Cliente_Id = pCliente_Id
                If Not Tabla.PrefacProformaWeb_UltimoArticulo Then
                    DS = GenereDSError(Tabla.MSG_Error)
                Else
                    DS = Tabla.Data
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Moves a pending order from pCliente_Id to pCliente_Nuevo_Id for the given user. An invalid
    ''' connection, a failed transfer and an exception all collapse to False. The table's MSG_Error
    ''' is not passed back, so the caller cannot tell which of these happened.
    ''' </summary>
    Public Function Trasladar_Pedido_Cliente(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pCliente_Id As Integer, ByVal pCliente_Nuevo_Id As Integer) As Boolean
        Dim Resultado As Boolean = False
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Facturacion.TFacturaLinea(_Transaccion.Conexion)
                If Tabla.Trasladar_Pedido_Cliente(pEmp_Id, pSuc_Id, pUsuario_Id, pCliente_Id, pCliente_Nuevo_Id) Then
                    Resultado = True
                End If
            End If
        Catch ex As Exception
            Resultado = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Changes a cash register's document number and logs the change, in that order. Col.Factura
    ''' receives the new number and Numero_Factura runs first. Only if it reports success does
    ''' Registrar_Cambio_Numero_Bitacora run with the user and the previous number. Example: moving
    ''' from 1200 to 1500 passes pNumero_Anterio=1200 and pNumeroDoc_Id=1500, so Col.Factura=1500
    ''' and the log receives 1200. If logging fails, the log's error is returned even though
    ''' Numero_Factura has already reported success.
    ''' </summary>
    Public Function Caja_Numero_Documento(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pUsuario_Id As Integer, ByVal pNumero_Anterio As Long, ByVal pNumeroDoc_Id As Long) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Caja_Id = pCaja_Id
                Tabla.Col.Factura = pNumeroDoc_Id
                If Not Tabla.Numero_Factura() Then
                    MSG_Error = Tabla.MSG_Error
                Else
                    If Not Tabla.Registrar_Cambio_Numero_Bitacora(pUsuario_Id, pNumero_Anterio) Then
                        MSG_Error = Tabla.MSG_Error
                    End If
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function


    ''' <summary>
    ''' Rebuilds an invoice for reprinting. Col gets the full five-part key, Imprimir runs with an
    ''' empty argument, and Tabla.Col is returned as the printed record. Invalid connection, a False
    ''' from Imprimir and exceptions all yield Nothing with no message, so callers must check for
    ''' Nothing.
    ''' </summary>
    Public Function Factura_Reimprimir(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc_id As Integer, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Integer) As TRegFactura
        Dim Resultado As TRegFactura = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Facturacion.TFactura(_Transaccion.Conexion, False)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.TipoDoc_id = pTipoDoc_id
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Caja_Id = pCaja_Id
                Tabla.Col.Factura_Id = pFactura_Id
                If Tabla.Imprimir("") Then
                    Resultado = Tabla.Col
                End If
            End If
        Catch ex As Exception
            Resultado = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Redoes invoice pFactura_id under the number pFactura_id_New. The old key plus operation,
    ''' closing and user ids go into Col, and the new number is passed to ReHacer. The empty Then
    ''' branch means success leaves the result as "".
    ''' </summary>
    Public Function Factura_ReHacer(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pTipoDoc_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Long, ByVal pFactura_id_New As Long, ByVal pOperacion_id As Long, ByVal pCierre_id As Long, ByVal pUsuario_id As Long) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Facturacion.TFactura(_Transaccion.Conexion, False)
                Tabla.Col.Emp_Id = pEmp_id
                Tabla.Col.TipoDoc_id = pTipoDoc_id
                Tabla.Col.Suc_Id = pSuc_id
                Tabla.Col.Caja_Id = pCaja_id
                Tabla.Col.Factura_Id = pFactura_id
                Tabla.Col.Operacion_id = pOperacion_id
                Tabla.Col.Cierre_id = pCierre_id
                Tabla.Col.Usuario_Id = pUsuario_id
                If Tabla.ReHacer(pFactura_id_New) Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function


    ''' <summary>
    ''' Saves an external price calculation by handing the caller's DataSet straight to the table
    ''' and calling Modify. Nothing here checks the DataSet's contents beforehand, so any problem
    ''' surfaces as Modify's MSG_Error or as an exception message.
    ''' </summary>
    Public Function Calculo_Precios_Ext_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosExt(_Transaccion.Conexion)
                Tabla.Data = pDatos
                If Tabla.Modify Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If

            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Applies an external price calculation from the supplied DataSet, passing the acting user id
    ''' to Aplicar. Like the Update method, it returns "" on success or a message.
    ''' </summary>
    Public Function Calculo_Precios_Ext_Aplicar(ByVal pConexion As String, ByVal pUsuario_id As Long, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosExt(_Transaccion.Conexion)
                Tabla.Data = pDatos
                If Tabla.Aplicar(pUsuario_id) Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function
    ''' <summary>
    ''' Loads one external price calculation by company, branch and Calculo_id. Unlike the List
    ''' method, an invalid connection or a False from ListKey returns Nothing, not an error DataSet.
    ''' Only an exception produces GenereDSError output.
    ''' </summary>
    Public Function Calculo_Precios_Ext_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCalculo_id As Long) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosExt(_Transaccion.Conexion)
                Tabla.Col.Emp_id = pEmp_id
                Tabla.Col.Suc_id = pSuc_id
                Tabla.Col.Calculo_id = pCalculo_id
                If Tabla.ListKey() Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Lists external price calculations using the filter plus a state string passed through to
    ''' Lista unchanged. Each failure path returns an error DataSet.
    ''' </summary>
    Public Function Calculo_Precios_Ext_List(ByVal pConexion As String, ByVal pParam As ParamFilter, ByVal pEstado As String) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosExt(_Transaccion.Conexion)
                If Tabla.Lista(pParam, pEstado) Then
                    DS = Tabla.Data
                Else
                    DS = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Local-price counterpart of Calculo_Precios_Ext_Update, working on TCalculoPreciosLocal with
    ''' the same "" or message result.
    ''' </summary>
    Public Function Calculo_Precios_Local_Update(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosLocal(_Transaccion.Conexion)
                Tabla.Data = pDatos
                If Tabla.Modify Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Local-price counterpart of Calculo_Precios_Ext_Aplicar; the user id is passed to Aplicar and
    ''' the DataSet is handed over as is.
    ''' </summary>
    Public Function Calculo_Precios_Local_Aplicar(ByVal pConexion As String, ByVal pUsuario_id As Long, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosLocal(_Transaccion.Conexion)
                Tabla.Data = pDatos
                If Tabla.Aplicar(pUsuario_id) Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function
    ''' <summary>
    ''' Loads one local price calculation keyed by Boleta_id instead of Calculo_id. As in the
    ''' external version, an invalid connection or a False from ListKey yields Nothing.
    ''' </summary>
    Public Function Calculo_Precios_Local_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pBoleta_id As Long) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosLocal(_Transaccion.Conexion)
                Tabla.Col.Emp_id = pEmp_id
                Tabla.Col.Suc_id = pSuc_id
                Tabla.Col.Boleta_id = pBoleta_id
                If Tabla.ListKey() Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Lists local price calculations through List, with no state argument, unlike the external
    ''' Lista. Each failure path returns an error DataSet.
    ''' </summary>
    Public Function Calculo_Precios_Local_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TCalculoPreciosLocal(_Transaccion.Conexion)
                If Tabla.List(pParam) Then
                    DS = Tabla.Data
                Else
                    DS = GenereDSError(Tabla.MSG_Error)
                End If
            Else
                DS = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Inserts a return from the supplied DataSet. On success the result is "ID:" followed by
    ''' Tabla.Caja.Devolucion, as read after Insert. For example, a value of 57 gives "ID:57". Since
    ''' failure messages are also non-empty, callers must recognise success by the "ID:" prefix.
    ''' </summary>
    Public Function Devolucion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Facturacion.TDevolucion(_Transaccion.Conexion)
                Tabla.Data = pDatos
                If Not Tabla.Insert Then
                    MSG_Error = Tabla.MSG_Error
                Else
                    MSG_Error = "ID:" & Tabla.Caja.Devolucion
                End If

            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function


    ''' <summary>
    ''' Lists invoices, choosing the query by the Articulo filter. An empty Articulo runs List, and
    ''' any other value runs List_Con_Articulo. VB's string = treats Nothing as equal to "", so an
    ''' unset Articulo also takes the List path. An invalid connection or a False query returns
    ''' Nothing; only exceptions produce an error DataSet.
    ''' </summary>
    Public Function Factura_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TFacturaInv(_Transaccion.Conexion)
                If pParam.Articulo = "" Then
                    If Tabla.List(pParam) Then
                        DS = Tabla.Data
                    End If
                Else
                    If Tabla.List_Con_Articulo(pParam) Then
                        DS = Tabla.Data
                    End If
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function
    ''' <summary>
    ''' Loads one invoice by its full key of company, document type, branch, cash register and
    ''' invoice id. An invalid connection or a False from ListKey returns Nothing.
    ''' </summary>
    Public Function Factura_ListKey(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc As TTipoDoc, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As Long) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TFacturaInv(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.TipoDoc_id = pTipoDoc
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Caja_Id = pCaja_Id
                Tabla.Col.Factura_Id = pFactura_Id
                If Tabla.ListKey Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Same key lookup as Factura_ListKey, but runs ListKey_SinVerificarSaldo and takes the invoice
    ''' id as a String assigned to Col.Factura_Id. If the value cannot be converted, the exception
    ''' message comes back through GenereDSError.
    ''' </summary>
    Public Function Factura_ListKeySinVerificarSaldo(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pTipoDoc As TTipoDoc, ByVal pSuc_Id As Integer, ByVal pCaja_Id As Integer, ByVal pFactura_Id As String) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.Inventario.TFacturaInv(_Transaccion.Conexion)
                Tabla.Col.Emp_Id = pEmp_Id
                Tabla.Col.TipoDoc_id = pTipoDoc
                Tabla.Col.Suc_Id = pSuc_Id
                Tabla.Col.Caja_Id = pCaja_Id
                Tabla.Col.Factura_Id = pFactura_Id
                If Tabla.ListKey_SinVerificarSaldo Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Lists returns matching the filter through TFacturaInv. Nothing is returned for an invalid
    ''' connection or a False query.
    ''' </summary>
    Public Function Devolucion_Lista_x_Fechas(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TFacturaInv(_Transaccion.Conexion)
                If Tabla.Devolucion_Lista_x_Fechas(pParam) Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Fetches credit-note print data for the filter. The same convention holds: Nothing on an
    ''' invalid connection or a False result, and an error DataSet only for exceptions.
    ''' </summary>
    Public Function Imprimir_Nota_Credito(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS As DataSet = Nothing
        Try
            If Me.ValidarConexion(pConexion) Then
                Dim Tabla As New WELVAVEX.Inventario.TFacturaInv(_Transaccion.Conexion)
                If Tabla.Imprimir_Nota_Credito(pParam) Then
                    DS = Tabla.Data
                End If
            End If
        Catch ex As Exception
            DS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return DS
    End Function

    ''' <summary>
    ''' Inserts a distribution by replacing Col with the caller's record. On success it returns
    ''' "ID:" plus Col.Dist_id, read after Insert, so the value is whatever Insert left in the
    ''' record.
    ''' </summary>
    Public Function Distribucion_Insert(ByVal pConexion As String, ByVal pDatos As TRegDistribucion) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TDistribucion(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Not Tabla.Insert Then
                    MSG_Error = Tabla.MSG_Error
                Else
                    MSG_Error = "ID:" & Tabla.Col.Dist_id
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Updates a distribution from the caller's record via Modify. The empty Then branch leaves ""
    ''' as the success result.
    ''' </summary>
    Public Function Distribucion_Update(ByVal pConexion As String, ByVal pDatos As TRegDistribucion) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TDistribucion(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Tabla.Modify Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Applies a distribution from the caller's record. No user id argument is passed here, unlike
    ''' the price-calculation Aplicar methods.
    ''' </summary>
    Public Function Distribucion_Aplicar(ByVal pConexion As String, ByVal pDatos As TRegDistribucion) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TDistribucion(_Transaccion.Conexion)
                Tabla.Col = pDatos
                If Tabla.Aplicar Then
                Else
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

    ''' <summary>
    ''' Removes a distribution keyed by company, branch and Dist_id, set on the table's own Col
    ''' record rather than on a caller-supplied record.
    ''' </summary>
    Public Function Distribucion_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pDist_id As Integer) As String
        Dim MSG_Error As String = ""
        Try
            If Me.ValidarConexion(pConexion) Then

                Dim Tabla As New WELVAVEX.CentroDistribucion.TDistribucion(_Transaccion.Conexion)
                Tabla.Col.Emp_id = pEmp_id
                Tabla.Col.Suc_id = pSuc_id
                Tabla.Col.Dist_id = pDist_id
                If Not Tabla.Remove Then
                    MSG_Error = Tabla.MSG_Error
                End If
            Else
                MSG_Error = "Conexión inválida!"
            End If
        Catch ex As Exception
            MSG_Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return MSG_Error
    End Function

End Class
