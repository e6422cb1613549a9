' Takes records synced from the sales side and writes each one through a data-layer object built
' on the inherited _Transaccion connection. The records cover cash-closing data, invoices,
' layaways, receipts, returns, withdrawals, incidents, messages and logs; the class also returns
' server tables for local refresh. Public methods hand the connection text to ValidarConexion and
' report back as text (empty means success), a Boolean or a DataSet; only the two table-list
' methods let "INICIAL" bypass that check, and each public method closes _Transaccion.Conexion in
' its Finally. After inserting, Sincr_Factura and Sincr_Devoluciones check whether loyalty
' payments or cards were involved. If so, they read the register's Host as terminal id, call
' TLealtad to accumulate wallet balance and record the outcome through
' Actualizar_Estado_Bitacora_Monedero_Acum. The _Hay_ flags are shared instance state:
' Sincr_Factura clears them, then Hay_FP_Lealtad sets them, then Sincr_Factura reads them.
Imports WELVAVEX.AccesoDatos

Public Class TSincronizacion
    Inherits TControlBusiness

    ''' <summary>
    ''' Passed as the module argument to Save_Msg in Sincr_Mensajes; nothing in this class changes
    ''' it after initialisation.
    ''' </summary>
    Private _Modulo_Punto_Venta As Integer = 2
    ''' <summary>
    ''' These four flags are set only by Hay_FP_Lealtad and read only by Sincr_Factura, which clears
    ''' all of them first, because as instance fields they would otherwise keep the previous
    ''' invoice's values.
    ''' </summary>
    Private _Hay_Monedero As Boolean
    Private _Hay_Cupon As Boolean
    Private _Hay_Puntos As Boolean
    Private _Hay_GiftCard As Boolean
    ''' <summary>
    ''' Filled from Devolucion_Efectivo in Sincr_Devoluciones; only when it is True are the original
    ''' invoice's forms of payment checked for a wallet refund.
    ''' </summary>
    Private _Devuelve_FP As Boolean

    Public Sub New()
        MyBase.New(GalvoVel.Punto_Venta)
    End Sub

#Region "   Sincronización Cierre de caja, facturacion, apartados   "

#Region "       Proceso Cierre de Caja      "

    ''' <summary>
    ''' Returns an empty string on success, otherwise the error text. A closing record that Exists
    ''' doesn't find is inserted; one that is already there is never inserted again and only goes
    ''' through Verificar_usuario, so resending the same closing doesn't reach Insert twice.
    ''' </summary>
    Public Function Sincr_OperacionCaja(ByVal pConexion As String, ByVal pCajaCierre As AccesoTablas.TRegCajaCierre) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lOperacionCaja As New WELVAVEX.Facturacion.TOperacionCaja(_Transaccion.Conexion)
                'Asignar datos
                lOperacionCaja.Col = pCajaCierre
                If lOperacionCaja.Exists = False Then
                    If lOperacionCaja.Insert = False Then
                        lMsgError = lOperacionCaja.MSG_Error
                    End If
                Else
                    'Las sincronizaciones de clientes se corrieron sin los datos actualizados, por tanto se actualizan los datos del cliente al sincronizar.
                    lOperacionCaja.Verificar_usuario()
                End If
            Else
                ' Callers get this same literal from every text-returning method here when
                ' ValidarConexion fails, which lets them tell a connection problem apart from a
                ' data error.
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            ' Runs after success, after a caught error and after an invalid connection alike, so
            ' the shared connection is left closed whichever way the method ends; the other public
            ' methods end the same way.
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Unlike Sincr_OperacionCaja there is no existence check: the record is assigned and only its
    ''' state is updated through Actualiza_Estado, with MSG_Error returned when that reports False.
    ''' </summary>
    Public Function Sincr_OperacionCajaAct_Estado(ByVal pConexion As String, ByVal pCajaCierre As AccesoTablas.TRegCajaCierre) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lOperacionCaja As New WELVAVEX.Facturacion.TOperacionCaja(_Transaccion.Conexion)
                'Asignar datos
                lOperacionCaja.Col = pCajaCierre
                If lOperacionCaja.Actualiza_Estado() = False Then
                    lMsgError = lOperacionCaja.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function
#End Region


    ''' <summary>
    ''' There is no Catch here, so an exception from Insert reaches the caller instead of coming
    ''' back as text, after Close runs in the Finally.
    ''' </summary>
    Public Function Sincr_BitacoraConteos(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegBitacoraConteoTablas) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lConteoTablas As New WELVAVEX.Facturacion.TBitacoraConteoTablas(_Transaccion.Conexion)
                'Asignar datos
                lConteoTablas.Col = pDatos
                ' There is no Exists check before Insert here, so a resend of the same counts goes
                ' straight to Insert again.
                If lConteoTablas.Insert = False Then
                    lMsgError = lConteoTablas.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Only row 0 of the Encabezado table supplies the invoice key. If the invoice already Exists,
    ''' nothing else runs and an empty string is returned. Otherwise the whole DataSet is inserted,
    ''' a linked pre-sale is updated, the loyalty log and terminal id are prepared, and TLealtad is
    ''' called when pUrlApiPlanLealtad is set. Any exception thrown along the way, including those
    ''' raised on purpose below, is logged and its message returned.
    ''' </summary>
    Public Function Sincr_Factura(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pUrlApiPlanLealtad As String) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lFact As New WELVAVEX.Facturacion.TFactura(_Transaccion.Conexion, False)
                ' A DataSet without an Encabezado table or without rows makes this line throw, and
                ' the Catch turns that into the returned message.
                With pDatos.Tables("Encabezado").Rows(0)
                    lFact.Col.Emp_Id = .Item("Emp_Id")
                    lFact.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lFact.Col.Suc_Id = .Item("Suc_Id")
                    lFact.Col.Caja_Id = .Item("Caja_Id")
                    lFact.Col.Factura_Id = .Item("Factura_Id")
                    lFact.Col.Cliente_Id = .Item("Cliente_Id")
                    lFact.Col.Fecha = .Item("Fecha")
                    lFact.Col.Total = .Item("Total")
                    lFact.Col.Factura_Origen = .Item("Factura_Origen")
                    lFact.Sincroniza = True
                End With
                'Verificar si existe la factura
                If lFact.Exists = False Then
                    'Si no existe la factura, se guarda y descuenta de inventario.
                    lFact.Data = pDatos
                    ' A failed insert is thrown rather than assigned, so the Catch logs it and
                    ' returns its text; none of the pre-sale or loyalty steps below run.
                    If lFact.Insert = False Then
                        Throw New Exception(lFact.MSG_Error)
                    Else
                        'Si la factura proviene de una preventa se debe actualizar el estado para que el proceso de Resurtido de las Bodegas
                        'no la tome en cuenta.
                        If pDatos.Tables("Encabezado").Rows(0).Item("Preventa_Id") > 0 Then
                            ' Two keys are built here. lPreventa.Col gets the new invoice's key
                            ' with the current time as Factura_Fecha, while lRegFact reuses its
                            ' Factura_Id field to hold Preventa_Id. Example: invoice 5001 made
                            ' from pre-sale 37 gives lPreventa.Col.Factura_Id = 5001 and
                            ' lRegFact.Factura_Id = 37.
                            Dim lPreventa As New WELVAVEX.Facturacion.TPreventa(_Transaccion.Conexion, False)
                            Dim lRegFact As New AccesoTablas.TRegFactura
                            With lPreventa
                                .Col.Emp_Id = pDatos.Tables("Encabezado").Rows(0).Item("Emp_Id")
                                .Col.TipoDoc_id = pDatos.Tables("Encabezado").Rows(0).Item("TipoDoc_id")
                                .Col.Suc_Id = pDatos.Tables("Encabezado").Rows(0).Item("Suc_Id")
                                .Col.Caja_Id = pDatos.Tables("Encabezado").Rows(0).Item("Caja_Id")
                                .Col.Factura_Id = pDatos.Tables("Encabezado").Rows(0).Item("Factura_Id")
                                .Col.Factura_Fecha = Now
                            End With
                            With lRegFact
                                .Emp_Id = pDatos.Tables("Encabezado").Rows(0).Item("Emp_Id")
                                .Suc_Id = pDatos.Tables("Encabezado").Rows(0).Item("Suc_Id")
                                .Factura_Id = pDatos.Tables("Encabezado").Rows(0).Item("Preventa_Id")
                            End With
                            lPreventa.Act_Estado_Preventa(lRegFact)
                        End If
                    End If

                    'Verificar formas de pago para identificar si hay acumulación de monedero.
                    Dim lTerminal_id As String = ""
                    'Verificar los RegFormasPago de la bitácora
                    _Hay_Monedero = False
                    ' Together with _Hay_Monedero just above, this clears all four flags before
                    ' Hay_FP_Lealtad runs, because that method only ever sets flags to True.
                    _Hay_Cupon = False
                    _Hay_Puntos = False
                    _Hay_GiftCard = False
                    ' Tables("FormaPago") gives Nothing when the DataSet has no such table, and
                    ' Hay_FP_Lealtad treats Nothing as a sale with no loyalty payments.
                    Hay_FP_Lealtad(pDatos.Tables("FormaPago"))

                    'Insertar en la bitácora de monedero acumulado
                    If ((pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") = "" Or pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") = "0") And
                        (pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") = "" Or pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") = "0")) And (_Hay_Monedero = True Or _Hay_Cupon = True Or _Hay_Puntos = True Or _Hay_GiftCard = True) Then
                        'Validar que solo si hubo monedero acumulado acumule al monedero y cupones en la bitacora 
                        If lFact.Insertar_Bitacora_Monedero_Acum() = False Then
                            ' The accumulation log row is written only when both header cards are
                            ' absent (each one empty or "0") and at least one loyalty payment type
                            ' was found. Example: MonederoTarj_id "0", CF_Tarjeta_Id "" and a
                            ' Puntos payment means the row is written; any real card number on the
                            ' header skips this step.
                            Throw New Exception(_MsgError)
                        End If
                    End If

                    ' Stays Nothing unless the next test passes, and lTerminal_id stays "" in that
                    ' case.
                    Dim lcatcaja As WELVAVEX.Catalogos.TCaja = Nothing
                    ' The register lookup runs when either header card holds a real value (not
                    ' empty and not "0") or any loyalty flag is set. Example: MonederoTarj_id
                    ' "12345" with only cash payments still loads the register.
                    If ((pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "0") Or
                        (pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "0")) Or _Hay_Monedero = True Or _Hay_Cupon = True Or _Hay_Puntos = True Or _Hay_GiftCard = True Then
                        lcatcaja = New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                        With lcatcaja
                            .Col.Emp_Id = lFact.Col.Emp_Id
                            .Col.Suc_Id = lFact.Col.Suc_Id
                            .Col.Caja_Id = lFact.Col.Caja_Id
                            ' ListKey loads the register row for the invoice's Emp_Id, Suc_Id and
                            ' Caja_Id; a False result aborts the sync with a terminal-id error.
                            If .ListKey = False Then
                                Throw New Exception("Problemas al obetener el identificador de la terminal en el proceso de acumulación de monedero.")
                            End If
                            If IsNothing(.Col) = False Then
                                ' The register's Host becomes the terminal id sent to TLealtad and
                                ' stored in the log; when Col is Nothing it stays "", and the
                                ' check further down then raises the terminal error.
                                lTerminal_id = .Col.Host
                            End If
                        End With
                    End If
                    'ENVIA CLIENTE A PUNTOS----------------------------------
                    If pUrlApiPlanLealtad <> "" Then
                        ' This is the test that loaded lcatcaja, minus _Hay_Cupon, so lcatcaja
                        ' is always loaded when it passes. The lTerminal_id check below also
                        ' guarantees lcatcaja.Col is set before its Host is read.
                        ' Coupon-only sales skip this block, and the whole block is skipped
                        ' when pUrlApiPlanLealtad is empty.
                        If ((pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "0") Or
                            (pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "0")) Or _Hay_Monedero = True Or _Hay_Puntos = True Or _Hay_GiftCard = True Then
                            ' An empty Host ends the sync with the same terminal error as a failed
                            ' ListKey, after the invoice has already been inserted.
                            If lTerminal_id <> "" Then
                                Dim lLealtad As New WELVAVEX.ControlBussness.TLealtad(pUrlApiPlanLealtad, pConexion)
                                ' IsCupon False sends the wallet accumulation. On True the log row
                                ' is marked applied (state 1 with an application date); on False
                                ' it is marked state 2. Both outcomes set the terminal and add one
                                ' to the attempt count.
                                If lLealtad.Monedero_Acumular(pDatos, lTerminal_id, False) = True Then
                                    If Actualizar_Estado_Bitacora_Monedero_Acum(lFact.Col.Emp_Id, lFact.Col.TipoDoc_id, lFact.Col.Suc_Id, lFact.Col.Caja_Id, lFact.Col.Factura_Id, lcatcaja.Col.Host, True, lLealtad.Resultado_Acumulacion.Monto_Acumular) = False Then
                                        Throw New Exception(lLealtad.Resultado_Acumulacion.Mensaje_Error)
                                    End If
                                Else
                                    ' A failed accumulation raises nothing by itself; the
                                    ' exception below is thrown only when the log update also
                                    ' fails, so a failed API call still ends with an empty string
                                    ' returned.
                                    If Actualizar_Estado_Bitacora_Monedero_Acum(lFact.Col.Emp_Id, lFact.Col.TipoDoc_id, lFact.Col.Suc_Id, lFact.Col.Caja_Id, lFact.Col.Factura_Id, lcatcaja.Col.Host, False, 0) = False Then
                                        Throw New Exception(lLealtad.Resultado_Acumulacion.Mensaje_Error)
                                    End If
                                    'No se levanta ningun mensaje, al no tener conexión con la API de Planlealtad no podemos finalizar la aplicación de la acumulación,
                                    'se deja en la bitácora el registro para su proceso por medio de otro punto de venta o cando la conexión esté restablecida.
                                End If
                            Else
                                Throw New Exception("Problemas al obetener el identificador de la terminal en el proceso de acumulación de monedero.")
                            End If
                        End If
                        ' Coupons are sent in a separate TLealtad call with IsCupon True, and only
                        ' for invoices whose Factura_Origen is "FA". Unlike the wallet branch, a
                        ' False result here aborts with the loyalty error message.
                        If _Hay_Cupon = True And lFact.Col.Factura_Origen = "FA" Then
                            Dim lLealtad As New WELVAVEX.ControlBussness.TLealtad(pUrlApiPlanLealtad, pConexion)
                            If lLealtad.Monedero_Acumular(pDatos, lTerminal_id, True) = False Then
                                Throw New Exception(lLealtad.Resultado_Acumulacion.Mensaje_Error)
                            End If
                        End If
                    Else
                        'El punto de venta esta configurado para trabajar sin comunicación con la API de Planlealtad.
                    End If
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            ' Only this method records the exception through Save_Msg before returning its
            ' message; the other text-returning methods just return ex.Message.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(ex)
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Despite its name, lMsgError is a Boolean that holds the result of Exists. An invalid
    ''' connection and any exception also give False, so False means either "not found" or "could
    ''' not be checked".
    ''' </summary>
    Public Function Sincr_Verifica_Sincr_Factura(ByVal pConexion As String, ByVal pDatos As DataSet) As Boolean
        Dim lMsgError As Boolean = True
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lFact As New WELVAVEX.Facturacion.TFactura(_Transaccion.Conexion, False)
                ' These assignments mirror Sincr_Factura's key so that Exists looks up the same
                ' record that Sincr_Factura would; Factura_Origen is the one field that is not
                ' copied.
                With pDatos.Tables("Encabezado").Rows(0)
                    lFact.Col.Emp_Id = .Item("Emp_Id")
                    lFact.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lFact.Col.Suc_Id = .Item("Suc_Id")
                    lFact.Col.Caja_Id = .Item("Caja_Id")
                    lFact.Col.Factura_Id = .Item("Factura_Id")
                    lFact.Col.Cliente_Id = .Item("Cliente_Id")
                    lFact.Col.Fecha = .Item("Fecha")
                    lFact.Col.Total = .Item("Total")
                    lFact.Sincroniza = True
                End With
                'Verificar si existe la factura
                lMsgError = lFact.Exists
            Else
                lMsgError = False
            End If
        Catch ex As Exception
            lMsgError = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' The key comes from row 0 of the Apartado table, with Fec_Actualizacion copied into
    ''' Fecha_Act. A layaway that already Exists is left untouched and an empty string is returned,
    ''' the same as after a successful insert.
    ''' </summary>
    Public Function Sincr_Apartado(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lObj As New WELVAVEX.Facturacion.TApartadoEncabezado(_Transaccion.Conexion)
                With pDatos.Tables("Apartado").Rows(0)
                    lObj.Sincroniza = True
                    lObj.Col.Emp_Id = .Item("Emp_Id")
                    lObj.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lObj.Col.Suc_Id = .Item("Suc_Id")
                    lObj.Col.Caja_Id = .Item("Caja_Id")
                    lObj.Col.Factura_Id = .Item("Factura_Id")
                    lObj.Col.Fecha_Act = .Item("Fec_Actualizacion")
                End With
                'Verificar si existe la factura
                If lObj.Exists = False Then
                    'Si no existe la factura, se guarda y descuenta de inventario.
                    lObj.Data = pDatos
                    If lObj.Insert = False Then
                        lMsgError = lObj.MSG_Error
                    End If
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' The return text is a status code: "" means inserted, "Esta" means the receipt already
    ''' existed, "No Actualiza Fecha" means Insert succeeded but left MSG_Error as "No", and any
    ''' other text is an error. Recibo_Id from the table goes into Col.Factura_Id as the key.
    ''' </summary>
    Public Function Sincr_Recibo(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lObj As New WELVAVEX.Facturacion.TRecibo(_Transaccion.Conexion, True)
                With pDatos.Tables("Recibo").Rows(0)
                    lObj.Col.Emp_Id = .Item("Emp_Id")
                    lObj.Col.Suc_Id = .Item("Suc_Id")
                    lObj.Col.Caja_Id = .Item("Caja_Id")
                    lObj.Col.Factura_Id = .Item("Recibo_Id")
                End With
                'Verificar si existe el recibo
                If lObj.Exists = False Then
                    'Si no existe el recibo lo guarda
                    lObj.Data = pDatos
                    If lObj.Insert = False Then
                        lMsgError = lObj.MSG_Error
                    ElseIf lObj.MSG_Error = "No" Then
                        lMsgError = "No Actualiza Fecha"
                    End If
                Else
                    lMsgError = "Esta"
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

#End Region


    ''' <summary>
    ''' There is no existence check: each call inserts the withdrawal record passed in, and Insert's
    ''' MSG_Error becomes the returned text when it fails.
    ''' </summary>
    Public Function Sincr_Caja_Retiro(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegCajaRetiro) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lObj As New WELVAVEX.Facturacion.TRetiroCaja(_Transaccion.Conexion, 2)
                'Asignar los datos que se van a insertar es ese objeto
                lObj.Col = pDatos
                If lObj.Insert() = False Then
                    lMsgError = lObj.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' The return is keyed by row 0 of Encabezado, and the refund-in-cash flag comes from row 0 of
    ''' Devolucion, so both tables must be present or the lookup throws and its message is returned.
    ''' A return that already Exists ends with an empty string. A new one is inserted and then goes
    ''' through the wallet steps when a card is on the header or the original payment used the
    ''' wallet.
    ''' </summary>
    Public Function Sincr_Devoluciones(ByVal pConexion As String, ByVal pDatos As DataSet, ByVal pUrlApiPlanLealtad As String) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDev As New WELVAVEX.Facturacion.TDevolucion(_Transaccion.Conexion)
                With pDatos.Tables("Encabezado").Rows(0)
                    lDev.Col.Emp_Id = .Item("Emp_Id")
                    lDev.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lDev.Col.Suc_Id = .Item("Suc_Id")
                    lDev.Col.Caja_Id = .Item("Caja_Id")
                    lDev.Col.Factura_Id = .Item("Factura_Id")
                    lDev.Col.Cliente_Id = .Item("Cliente_Id")
                    lDev.Col.Fecha = .Item("Fecha")
                    lDev.Col.Total = .Item("Total")

                End With
                With pDatos.Tables("Devolucion").Rows(0)
                    _Devuelve_FP = .Item("Devolucion_Efectivo")
                End With
                lDev.Sincroniza = True
                'Verificar si existe la factura
                If lDev.Exists = False Then
                    'Si no existe la devolucion, se guarda y descuenta de inventario.
                    lDev.Data = pDatos
                    ' A failed insert is thrown so the wallet steps are skipped; the message comes
                    ' back through the Catch, which here does not call Save_Msg.
                    If lDev.Insert = False Then
                        Throw New Exception(lDev.MSG_Error)
                    End If

                    'Verificar formas de pago para identificar si hay redención de monedero.
                    Dim lTerminal_id As String = ""
                    Dim lHay_DevMonedero As Boolean = False
                    If _Devuelve_FP = True Then
                        ' Only a cash refund asks Devuelve_FP_Monedero whether the original
                        ' invoice was paid with the wallet. The key used is the TipoDoc_Factura,
                        ' Suc_Factura, Caja_Factura and Factura_Id fields of the Devolucion row,
                        ' not the return's own key.
                        lHay_DevMonedero = lDev.Devuelve_FP_Monedero(pDatos.Tables("Devolucion").Rows(0).Item("Emp_Id"),
                                                                     pDatos.Tables("Devolucion").Rows(0).Item("TipoDoc_Factura"),
                                                                     pDatos.Tables("Devolucion").Rows(0).Item("Suc_Factura"),
                                                                     pDatos.Tables("Devolucion").Rows(0).Item("Caja_Factura"),
                                                                     pDatos.Tables("Devolucion").Rows(0).Item("Factura_Id"))
                    End If

                    ' The terminal is looked up and TLealtad called when either header card holds
                    ' a real value (not empty and not "0") or the refund goes back to the wallet.
                    ' Example: both cards "0" and lHay_DevMonedero False means nothing past the
                    ' insert runs.
                    If ((pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("MonederoTarj_id") <> "0") Or
                        (pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "" And pDatos.Tables("Encabezado").Rows(0).Item("CF_Tarjeta_Id") <> "0")) Or lHay_DevMonedero = True Then
                        Dim lcatcaja As WELVAVEX.Catalogos.TCaja = New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                        With lcatcaja
                            .Col.Emp_Id = lDev.Col.Emp_Id
                            .Col.Suc_Id = lDev.Col.Suc_Id
                            .Col.Caja_Id = lDev.Col.Caja_Id
                            If .ListKey = False Then
                                Throw New Exception("Problemas al obetener el identificador de la terminal en el proceso de acumulación de monedero.")
                            End If
                            If IsNothing(.Col) = False Then
                                lTerminal_id = .Col.Host
                            End If
                            ' An empty Host, including the case where ListKey left Col as Nothing,
                            ' raises the terminal error after the return was already inserted.
                            If lTerminal_id <> "" Then
                                Dim lLealtad As New WELVAVEX.ControlBussness.TLealtad(pUrlApiPlanLealtad, pConexion)
                                'Se envia el parametro IsCupon como falso,por que en la devolucion de cupones se abonan en la tabla de CuponesGenerados en la transaccion y no se maneja en el monedero
                                If lLealtad.Monedero_Acumular(pDatos, lTerminal_id, False) = True Then
                                    If Actualizar_Estado_Bitacora_Monedero_Acum(lDev.Col.Emp_Id, lDev.Col.TipoDoc_id, lDev.Col.Suc_Id, lDev.Col.Caja_Id, lDev.Col.Factura_Id, lcatcaja.Col.Host, True, lLealtad.Resultado_Acumulacion.Monto_Acumular) = False Then
                                        Throw New Exception(lLealtad.Resultado_Acumulacion.Mensaje_Error)
                                    End If
                                Else
                                    ' As in Sincr_Factura, a failed accumulation only marks the
                                    ' log row as state 2 with another attempt counted; an error is
                                    ' raised only if that log update itself fails.
                                    If Actualizar_Estado_Bitacora_Monedero_Acum(lDev.Col.Emp_Id, lDev.Col.TipoDoc_id, lDev.Col.Suc_Id, lDev.Col.Caja_Id, lDev.Col.Factura_Id, lcatcaja.Col.Host, False, 0) = False Then
                                        Throw New Exception(lLealtad.Resultado_Acumulacion.Mensaje_Error)
                                    End If
                                End If
                            Else
                                Throw New Exception("Problemas al obetener el identificador de la terminal en el proceso de acumulación de monedero.")
                            End If
                        End With
                    End If
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Mirrors Sincr_Verifica_Sincr_Factura: it returns Exists for the return's key, and gives
    ''' False for an invalid connection or any exception.
    ''' </summary>
    Public Function Sincr_Verifica_Sincr_Devolucion(ByVal pConexion As String, ByVal pDatos As DataSet) As Boolean
        Dim lMsgError As Boolean = True
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDev As New WELVAVEX.Facturacion.TDevolucion(_Transaccion.Conexion)
                With pDatos.Tables("Encabezado").Rows(0)
                    lDev.Col.Emp_Id = .Item("Emp_Id")
                    lDev.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lDev.Col.Suc_Id = .Item("Suc_Id")
                    lDev.Col.Caja_Id = .Item("Caja_Id")
                    lDev.Col.Factura_Id = .Item("Factura_Id")
                    lDev.Col.Cliente_Id = .Item("Cliente_Id")
                    lDev.Col.Fecha = .Item("Fecha")
                    lDev.Col.Total = .Item("Total")
                    lDev.Sincroniza = True
                End With
                'Verificar si existe la devolucion
                lMsgError = lDev.Exists
            Else
                lMsgError = False
            End If
        Catch ex As Exception
            lMsgError = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' A layaway return that already Exists is skipped and reported as success. Only the five key
    ''' fields are copied before Exists; the whole DataSet is handed over just before Insert.
    ''' </summary>
    Public Function Sincr_Devoluciones_Apartado(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lDev As New WELVAVEX.Facturacion.TDevolucionApartado(_Transaccion.Conexion)
                With pDatos.Tables("Encabezado").Rows(0)
                    lDev.Col.Emp_Id = .Item("Emp_Id")
                    lDev.Col.TipoDoc_id = .Item("TipoDoc_id")
                    lDev.Col.Suc_Id = .Item("Suc_Id")
                    lDev.Col.Caja_Id = .Item("Caja_Id")
                    lDev.Col.Factura_Id = .Item("Factura_Id")
                End With
                lDev.Sincroniza = True
                'Verificar si existe la factura
                If lDev.Exists = False Then
                    'Si no existe la factura, se guarda y descuenta de inventario.
                    lDev.Data = pDatos
                    If lDev.Insert = False Then
                        lMsgError = lDev.MSG_Error
                    End If
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Unlike the insert-based methods, Aplicar(True) returns the message text itself. Two messages
    ''' are turned into success before it reaches the caller.
    ''' </summary>
    Public Function Sincr_Incidencia(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegIncidencia) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lObj As New WELVAVEX.Catalogos.TIncidencia(_Transaccion.Conexion)
                'Asignar los datos que se van a insertar es ese objeto
                lObj.Col = pDatos
                lMsgError = lObj.Aplicar(True)
                ' Any message that contains ", fecha de " is cleared. The employee text is
                ' compared upper-cased on both sides, so it must match exactly apart from letter
                ' case; for example "el empleado no existe" is also cleared.
                If lMsgError.Contains(", fecha de ") = True Then
                    lMsgError = ""
                ElseIf lMsgError.ToUpper = "El empleado no existe".ToUpper Then
                    'Si el empleado no existe en la sucursal, se omite el mensaje. Si en la sincronizacion de empleados existe algun
                    ' problema y no sincroniza el empleado, al momento de la sincronización de una incidencia, se validará si es administrador
                    'de lo contrario se omite el mensaje.
                    lMsgError = ""
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    Public Function Sincr_Mensajes(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                ' Whatever text Save_Msg returns for the DataSet is passed straight back to the
                ' caller as the result.
                lMsgError = WELVAVEX.MENSAJES.Metodos.Save_Msg(pDatos, _Modulo_Punto_Venta)
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    Public Function Sincr_sckTarjeta(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegsckTarjeta_Autorizada) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lObj As New WELVAVEX.Catalogos.TsckTarjeta_Autorizada(_Transaccion.Conexion)
                'Asignar los datos que se van a insertar es ese objeto
                lObj.Col = pDatos
                ' Sincroniza is set on the record after it is assigned to Col and before Insert,
                ' the same order used in Sincr_BitacoraGeneral and
                ' Sincr_CajaCierre_AutorizadorCierre.
                lObj.Col.Sincroniza = True
                If lObj.Insert = False Then
                    lMsgError = lObj.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    Public Function Sincr_CajaResolucion(ByVal pConexion As String, ByVal pCajaResolucion As AccesoTablas.TRegCajaResolucion) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lCajaResolucion As New WELVAVEX.Catalogos.TCajaResolucion(_Transaccion.Conexion)
                'Asignar datos
                lCajaResolucion.Col = pCajaResolucion
                ' Like Sincr_OperacionCajaAct_Estado, this only updates state on the assigned
                ' record and never inserts.
                If lCajaResolucion.Actualiza_Estado() = False Then
                    lMsgError = lCajaResolucion.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    Public Function Sincr_BitacoraGeneral(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegBitacoraGeneral) As String
        Dim lMsgError As String = ""
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lBitacoraGeneral As New WELVAVEX.Catalogos.TBitacoraGeneral(_Transaccion.Conexion)
                'Asignar datos
                lBitacoraGeneral.Col = pDatos
                ' Sincroniza is set after the assignment so that the record Insert sees has it
                ' set, whatever value the caller sent.
                lBitacoraGeneral.Col.Sincroniza = True
                If lBitacoraGeneral.Insert = False Then
                    lMsgError = lBitacoraGeneral.MSG_Error
                End If
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

#Region "       Sincronización Server a Local      "

    ''' <summary>
    ''' There are three outcomes. A DataSet from the data layer means success; Nothing comes back
    ''' when the connection is invalid or the data layer returns False; a DataSet built by
    ''' GenereDSError comes back when an exception is thrown. Callers have to check for Nothing
    ''' before reading tables.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas(ByVal pConexion As String,
                                              ByVal pEmp_Id As Integer,
                                              ByVal pSuc_Id As Integer,
                                              ByVal pCaja_Id As Integer) As DataSet
        Dim lDS As DataSet = Nothing

        Try
            ' The comparison ignores case, so "inicial" and "Inicial" also skip ValidarConexion; a
            ' Nothing pConexion throws here, and that comes back as the error DataSet.
            If pConexion.ToUpper = "INICIAL" Then
                Dim lSincBD As New Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sinc_ServerToLocal_Tablas(pEmp_Id,
                                                     pSuc_Id,
                                                     pCaja_Id) = True Then
                    lDS = lSincBD.Data
                End If
            ElseIf ValidarConexion(pConexion) = True Then
                Dim lSincBD As New Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sinc_ServerToLocal_Tablas(pEmp_Id,
                                                     pSuc_Id,
                                                     pCaja_Id) = True Then
                    lDS = lSincBD.Data
                End If
            End If
        Catch ex As Exception
            lDS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lDS
    End Function

    ''' <summary>
    ''' Has the same three outcomes as Sinc_ServerToLocal_Tablas, with pPrioridad passed to the data
    ''' layer in place of the company, branch and register ids.
    ''' </summary>
    Public Function Sinc_ServerToLocal_Tablas_Prioridad(ByVal pConexion As String, ByVal pPrioridad As String) As DataSet
        Dim lDS As DataSet = Nothing

        Try
            ' "INICIAL" in any case skips ValidarConexion, as in Sinc_ServerToLocal_Tablas; apart
            ' from that, both branches are the same.
            If pConexion.ToUpper = "INICIAL" Then
                Dim lSincBD As New Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sinc_ServerToLocal_Tablas_Prioridad(pPrioridad) = True Then
                    lDS = lSincBD.Data
                End If
            ElseIf ValidarConexion(pConexion) = True Then
                Dim lSincBD As New Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sinc_ServerToLocal_Tablas_Prioridad(pPrioridad) = True Then
                    lDS = lSincBD.Data
                End If
            End If
        Catch ex As Exception
            lDS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lDS
    End Function

    ''' <summary>
    ''' Returns True only when the connection validates and the data-layer update reports True; an
    ''' invalid connection and any exception both give False, with no message kept.
    ''' </summary>
    Public Function Sinc_ServerToLocal_ActualizaFecha(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFecha As DateTime) As Boolean
        Dim lMsgError As Boolean = False
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lSincBD As New WELVAVEX.Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sinc_ServerToLocal_ActualizaFecha(pTabla, pEmp_id, pSuc_id, pCaja_id, pFecha) = True Then
                    lMsgError = True
                End If
            End If
        Catch ex As Exception
            lMsgError = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' Returns Nothing when the connection is invalid or the query fails. There is no Catch here,
    ''' so exceptions reach the caller after Close runs in the Finally.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_Data(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pBodega_Id As Integer, ByVal pIntento As Integer, ByVal pTablaCampos As String, ByVal pObtenerCantidad As Boolean) As DataSet
        Dim lDs As DataSet = Nothing
        Try
            If ValidarConexion(pConexion) = True Then
                Dim lSincBD As New WELVAVEX.Facturacion.TSincronizacion(_Transaccion.Conexion)
                ' All arguments, including pObtenerCantidad, go to the data layer unchanged; its
                ' Data is returned only when that call reports True.
                If lSincBD.Sincronizacion_ServerToLocal_Data(pTabla, pEmp_id, pSuc_id, pCaja_id, pBodega_Id, pIntento, pTablaCampos, pObtenerCantidad) = True Then
                    lDs = lSincBD.Data
                End If
            End If
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lDs
    End Function

    ''' <summary>
    ''' Unlike Sincronizacion_ServerToLocal_Data, an exception here comes back as a GenereDSError
    ''' DataSet rather than reaching the caller, and there is no pObtenerCantidad argument. An
    ''' invalid connection still gives Nothing.
    ''' </summary>
    Public Function SincronizacionInicial_ServerToLocal_Data(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pBodega_Id As Integer, ByVal pIntento As Integer, ByVal pTablaCampos As String) As DataSet
        Dim lDS As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) = True Then
                Dim lSincBD As New Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.SincronizacionInicial_ServerToLocal_Data(pTabla, pEmp_id, pSuc_id, pCaja_id, pBodega_Id, pIntento, pTablaCampos) = True Then
                    lDS = lSincBD.Data
                End If
            End If
        Catch ex As Exception
            lDS = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return lDS
    End Function

    ''' <summary>
    ''' Like Sinc_ServerToLocal_ActualizaFecha, but pConsecutivo is also passed on; the result is
    ''' True only when the data layer reports success.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_ActualizaFecha(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFecha As DateTime, ByVal pConsecutivo As Long) As Boolean
        Dim lMsgError As Boolean = False

        Try
            If ValidarConexion(pConexion) = True Then
                Dim lSincBD As New WELVAVEX.Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sincronizacion_ServerToLocal_ActualizaFecha(pTabla, pEmp_id, pSuc_id, pCaja_id, pFecha, pConsecutivo) = True Then
                    lMsgError = True
                End If
            End If
        Catch ex As Exception
            lMsgError = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function


    ''' <summary>
    ''' Only the consecutive value is passed on, with no date. As in the other Boolean methods,
    ''' False covers an invalid connection, a False from the data layer and any exception.
    ''' </summary>
    Public Function Sincronizacion_ServerToLocal_ActualizaConsecutivo(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pConsecutivo As Long) As Boolean
        Dim lMsgError As Boolean = False

        Try
            If ValidarConexion(pConexion) = True Then
                Dim lSincBD As New WELVAVEX.Facturacion.TSincronizacion(_Transaccion.Conexion)
                If lSincBD.Sincronizacion_ServerToLocal_ActualizaConsecutivo(pTabla, pEmp_id, pSuc_id, pCaja_id, pConsecutivo) = True Then
                    lMsgError = True
                End If
            End If
        Catch ex As Exception
            lMsgError = False
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function
#End Region

    Public Function Sincr_CajaCierre_AutorizadorCierre(ByVal pConexion As String, ByVal pDatos As AccesoTablas.TRegCajaCierreAutorizadorCierre) As String
        Dim lMsgError As String = String.Empty
        Try
            If ValidarConexion(pConexion) = True Then
                Dim CajaCierreAutorizadorCierre As New WELVAVEX.Facturacion.TCajaCierreAutorizadorCierre(_Transaccion.Conexion)
                CajaCierreAutorizadorCierre.Col = pDatos
                CajaCierreAutorizadorCierre.Col.Sincroniza = True
                If CajaCierreAutorizadorCierre.Insert = False Then
                    lMsgError = CajaCierreAutorizadorCierre.MSG_Error
                End If
                ' Only drops the local reference; the connection is still closed by the Finally
                ' below.
                CajaCierreAutorizadorCierre = Nothing
            Else
                lMsgError = "Conexión inválida!"
            End If
        Catch ex As Exception
            lMsgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try
        Return lMsgError
    End Function

    ''' <summary>
    ''' An invalid connection and every failure, including building the ChatBot connection,
    ''' end silently (the empty Catch), so the caller gets no signal.
    ''' </summary>
    Public Sub Sincronizar_ServerToChatBot_Data(ByVal pConexion As String, ByVal pTabla As String, ByVal pEmp_Id As Integer, ByVal pSucursales_Id As String, ByVal pFecha As DateTime)
        Try
            If ValidarConexion(pConexion) = True Then
                'Sincroniza Empleados de cada tienda pSucursales_Id = ( 450, 451, 452, 453, 454 )
                Dim lSinc As New Catalogos.TSincronizacionTablas(_Transaccion.Conexion, New TTransaction(GalvoVel.LD_ChatBot.ToString).Conexion)
                lSinc.Sincronizar_ServerToLocal(pTabla, pEmp_Id, pSucursales_Id, pFecha)
            End If
        Catch ex As Exception
        Finally
            _Transaccion.Conexion.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Scans every payment row and sets the flag for each loyalty Tipo_Id it finds. It never clears
    ''' a flag, which is why Sincr_Factura resets them before calling it. An exception only stores
    ''' its message in _MsgError, and any flags set before it stay set.
    ''' </summary>
    Private Sub Hay_FP_Lealtad(ByVal pFormasPago As DataTable)
        Try
            If Not IsNothing(pFormasPago) Then
                For Each pRow As DataRow In pFormasPago.Rows
                    If pRow("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Monedero_Electronico Then
                        _Hay_Monedero = True
                    End If
                    If pRow("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Cupon_Descuento Then
                        _Hay_Cupon = True
                    End If
                    If pRow("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Puntos Then
                        _Hay_Puntos = True
                    End If
                    If pRow("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.GiftCard Then
                        _Hay_GiftCard = True
                    End If
                    ' Once all four types have been seen, later rows cannot change anything, so
                    ' the scan stops early; for example, a sale with 50 payment rows whose first
                    ' four rows cover all four types ends after the fourth.
                    If _Hay_Cupon = True And _Hay_Monedero = True And _Hay_Puntos = True And _Hay_GiftCard = True Then Exit Sub
                Next
            End If
        Catch ex As Exception
            _MsgError = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Finds the log row by the document's five-part key and updates it. Terminal_Id is always
    ''' written; pAplicada True gives state 1 with the current time as application date, and False
    ''' gives state 2. On any failure it returns False and sets _MsgError with a fixed prefix.
    ''' </summary>
    Private Function Actualizar_Estado_Bitacora_Monedero_Acum(ByVal pEmp_Id As Integer,
                                                      ByVal pTipoDoc_Id As Integer,
                                                      ByVal pSuc_Id As Integer,
                                                      ByVal pCaja_Id As Integer,
                                                      ByVal pFactura_Id As Integer,
                                                      ByVal pTerminal As String,
                                                      ByVal pAplicada As Boolean, ByVal pMonto_Acumulado As Double) As Boolean
        Try
            Dim lQuery As New WELVAVEX.AccesoDatos.TQuery(_Transaccion.Conexion)
            Dim lUpdate As New WELVAVEX.AccesoDatos.TUpdate(_Transaccion.Conexion)
            Dim lBitacora_Id As Long = 0
            'Leer el valor de bitacora_Id.
            With lQuery
                .Selected(New TField("Bitacora_Id"))
                .From(New AccesoDatos.TFrom("Monedero_Bitacora_Acum", True))
                .Where(New TField("Emp_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("TipoDoc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
                .Where(New TField("Suc_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Caja_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pCaja_Id))
                .Where(New TField("Factura_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(pFactura_Id))
                'Ejecutar la consulta.
                If .Open = False Then Throw New Exception(.MSG_Error)
                ' When no log row matches, nothing is updated and the method still returns True;
                ' in Sincr_Factura this is the case whenever the log insert was skipped because a
                ' card was on the header.
                If .RowCount > 0 Then
                    ' Only the first matching row's Bitacora_Id is used, so if the key matches
                    ' several rows, only that one is updated.
                    lBitacora_Id = .Data.Rows(0)("Bitacora_Id")
                    'Actualizar el estado de la bitácora de monedero acumulado.
                    With lUpdate
                        .Table = "Monedero_Bitacora_Acum"
                        .SetValue("Terminal_Id", New WELVAVEX.AccesoDatos.TValue(pTerminal))
                        If pAplicada = True Then
                            .SetValue("Bitacora_Fecha_Aplicacion", New WELVAVEX.AccesoDatos.TValue(Now))
                            .SetValue("Bitacora_Estado", New WELVAVEX.AccesoDatos.TValue(1))
                        Else
                            .SetValue("Bitacora_Estado", New WELVAVEX.AccesoDatos.TValue(2))
                        End If
                        ' The increment is written as an expression in the UPDATE,
                        ' Bitacora_Num_Intentos + 1, so the database adds to its stored value.
                        ' Example: a row at 2 attempts becomes 3 after either outcome.
                        .SetValue("Bitacora_Num_Intentos", New WELVAVEX.AccesoDatos.TExpOperation(New TField("Bitacora_Num_Intentos"), AccesoDatos.OperacionExp.Suma, New WELVAVEX.AccesoDatos.TValue(1)))
                        .Where(New TField("Bitacora_Id"), WELVAVEX.AccesoDatos.OperadoresFiltros.Igual, New TValue(lBitacora_Id))
                        If .Execute = False Then Throw New Exception(.MSG_Error)
                    End With
                End If
            End With
            Return True
        Catch ex As Exception
            _MsgError = "Problemas al actualizar la bitácora de acumulación. " & ex.Message
            Return False
        End Try
    End Function

End Class
