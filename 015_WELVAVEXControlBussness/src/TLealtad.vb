' Sends loyalty-wallet postings for one sales document to a remote loyalty plan API and keeps the
' service's reply. Monedero_Acumular reads the "Encabezado", "Detalle" and "FormaPago" tables,
' plus "Devolucion" for returns, from the given DataSet. It flattens the detail and payment rows
' into comma-separated, pipe-delimited strings and chooses "SUMA" or "RESTA". It then posts them
' through the loyalty client. For invoices from some interface batches it then sends
' "DESCOMPROMETE" postings, using reference documents found by the two query helpers.
' Consulta_Tarjeta supplies the plan and card type, and every failure ends up in
' Resultado_Acumulacion.Mensaje_Error with a False return.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.PlanLealtad
Imports System.Data

Public Class TLealtad
    Inherits TControlBusiness

    ''' <summary>
    ''' Base address of the loyalty API; each call appends its own "/Api/Tarjeta/..." path to it.
    ''' </summary>
    Private _UrlApiPlanLealtad As String
    ''' <summary>
    ''' Holds the constructor's pConexion value, which is passed as the key argument on every
    ''' loyalty client call; database queries use _Transaccion.Conexion instead.
    ''' </summary>
    Private _Llave As String
    ''' <summary>
    ''' Client object that every card query and posting goes through; it is created once in the
    ''' constructor and reused for all calls.
    ''' </summary>
    Private _Lealtad As WELVAVEX.PlanLealtad.TLealtad
    ''' <summary>
    ''' Reply of the most recent posting; a later DESCOMPROMETE call replaces the main call's reply,
    ''' so only the last one is kept.
    ''' </summary>
    Private _Resultado_Acumulacion As WELVAVEX.PlanLealtad.MonederoAcumulaModel
    ''' <summary>
    ''' Invoice helper, created only on the return path to read the original invoice's payment rows.
    ''' </summary>
    Private _Facturacion As WELVAVEX.Facturacion.TFactura

    ''' <summary>
    ''' Callers read Mensaje_Error here after Monedero_Acumular returns False to learn why the
    ''' posting failed.
    ''' </summary>
    Public ReadOnly Property Resultado_Acumulacion() As WELVAVEX.PlanLealtad.MonederoAcumulaModel
        Get
            Return Me._Resultado_Acumulacion
        End Get
    End Property

    ''' <summary>
    ''' pConexion is kept only as the API key; a new loyalty client is built per instance.
    ''' </summary>
    Public Sub New(pUrlApiPlanLealtad As String, pConexion As String)
        MyBase.New(GalvoVel.Otros)
        _UrlApiPlanLealtad = pUrlApiPlanLealtad
        _Llave = pConexion
        _Lealtad = New WELVAVEX.PlanLealtad.TLealtad
    End Sub


    ''' <summary>
    ''' Needs at least one "Encabezado" row and a "Detalle" table; "FormaPago" is read for sales and
    ''' "Devolucion" for returns. pEs_Cupon skips the follow-up releases and stops wallet payments
    ''' from changing the plan or card type. A cheque payment then marks the posting as a coupon.
    ''' </summary>
    Public Function Monedero_Acumular(pDsDatos As DataSet, pTerminal_Id As String, pEs_Cupon As Boolean) As Boolean
        Try
            ' A fresh model is set before anything can fail, so both Catch blocks always have an
            ' object to write Mensaje_Error into.
            Me._Resultado_Acumulacion = New WELVAVEX.PlanLealtad.MonederoAcumulaModel

            ' The default card type is overridden below by the header fallback, the card lookup,
            ' or the payment rows.
            Dim vTipo_Tarjeta As WELVAVEX.AccesoTablas.TTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.MonederoElectronico

            ' An empty "Encabezado" table throws here, and the outer Catch turns that into a False
            ' return.
            Dim drEnc As DataRow = pDsDatos.Tables("Encabezado").Rows(0)
            Dim vEmp_Id As Integer = drEnc.Item("Emp_Id")
            Dim vTipoDoc_Id As Integer = drEnc.Item("TipoDoc_Id")
            Dim vTarjeta As String = drEnc.Item("MonederoTarj_Id")
            Dim vMonedero_Tarj_Id_Efe As String = ""
            Dim vMonedero_Tarj_Id_GfC As String = ""
            Dim vFormaPago_Pago As Boolean = False
            Dim vFormaPago_Pago_EFE As Boolean = False
            Dim vFormaPago_Pago_GFC As Boolean = False
            Dim vFormaPago_Pago_Monto_EFE As Double = 0
            Dim vFormaPago_Pago_Monto_GFC As Double = 0

            ' With no wallet card on the header, the CF_Tarjeta_Id card is used and the type
            ' becomes Tarjeta.
            If vTarjeta = "" Then
                vTarjeta = drEnc.Item("CF_Tarjeta_Id")
                vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Tarjeta
            End If

            Dim vMonedero As WELVAVEX.PlanLealtad.TarjetaModel = Consulta_Tarjeta(vTipo_Tarjeta, vTarjeta, vEmp_Id)

            ' Document types not matched below keep "SUMA", so they are posted as an accumulation.
            Dim vTipoPlan As String = "SUMA"
            Dim vPlan_Id As Integer = 0
            Dim vNumero As String = ""

            ' The customer is loaded only to get Tipo_Id for the transaction id; a failed load
            ' aborts with the client's message.
            Dim vCliente As New WELVAVEX.Catalogos.TCliente(_Transaccion.Conexion)
            vCliente.Col.Emp_Id = drEnc.Item("Emp_Id")
            vCliente.Col.Cliente_Id = drEnc.Item("Cliente_Id")
            If Not vCliente.ListKey Then
                Throw New Exception("Problemas al consultar el cliente. " & vCliente.MSG_Error)
            End If

            Dim vTransaccion_Id As String = drEnc.Item("Emp_Id") & "|" & drEnc.Item("TipoDoc_Id") & "|" & drEnc.Item("Suc_Id") & "|" _
                           & drEnc.Item("Caja_Id") & "|" & drEnc.Item("Factura_Id") & "|" & drEnc.Item("Cliente_Id") & "|" _
                           & vCliente.Col.Tipo_Id.ToString & "|" & drEnc.Item("Vendedor_Id") & "|" & drEnc.Item("Factura_Origen")
            Dim vTerminal_Id As String = pTerminal_Id
            ' Sent as the purchase amount; on returns with a Tarjeta card it is replaced by the
            ' header's Puntos.
            Dim vTotal_Compra As Decimal = drEnc.Item("Total")
            Dim vUsuario_Id As Integer = drEnc.Item("Usuario_Id")
            ' Fixed values for the main posting: account 0, point of sale True, and no balance
            ' release.
            Dim vCuenta_Id As Integer = 0
            Dim vEsPuntoVenta As Boolean = True
            Dim vEsDescomprometeSaldo As Boolean = False

            Dim vListaDetalle As String = ""
            Dim vListaFormasPago As String = ""
            Dim vLoteInterfaz As String = drEnc.Item("Factura_Origen")
            Dim vDocumento_Devolucion As String = ""

            If Not IsNothing(vMonedero) Then
                vPlan_Id = vMonedero.Plan_Id
                vTipo_Tarjeta = vMonedero.Tipo_Tarjeta
            End If

            ' Returns, credit notes and cancelled layaways subtract, and their transaction id gets
            ' Factura_Devolucion_Efectivo appended.
            If vTipoDoc_Id = TTipoDoc.Factura_Contado Or vTipoDoc_Id = TTipoDoc.Factura_Credito Then
                vTipoPlan = "SUMA"
            ElseIf vTipoDoc_Id = TTipoDoc.Devolucion Or vTipoDoc_Id = TTipoDoc.Nota_Credito Or vTipoDoc_Id = TTipoDoc.Anular_Apartado Then

                vTransaccion_Id += "|" & drEnc.Item("Factura_Devolucion_Efectivo")
                vTipoPlan = "RESTA"

            End If

            ' Each detail row gives seven "|"-joined fields, and rows are joined by ",". Two rows
            ' give e.g. "A1|2|10|0|1.6|1|6,A2|1|5|0|0.8|1|3".
            For Each drDet As DataRow In pDsDatos.Tables("Detalle").Rows
                If vListaDetalle <> "" Then
                    vListaDetalle += "," & drDet.Item("Articulo_Id") & "|" _
                                  & drDet.Item("Cantidad") & "|" _
                                  & drDet.Item("Precio_Unitario") & "|" _
                                  & drDet.Item("Descuento_Monto") & "|" _
                                  & drDet.Item("Impuesto_Monto") & "|" _
                                  & drDet.Item("AcumMonedero") & "|" _
                                  & drDet.Item("Costo_Unitario")
                Else
                    vListaDetalle = drDet.Item("Articulo_Id") & "|" _
                                  & drDet.Item("Cantidad") & "|" _
                                  & drDet.Item("Precio_Unitario") & "|" _
                                  & drDet.Item("Descuento_Monto") & "|" _
                                  & drDet.Item("Impuesto_Monto") & "|" _
                                  & drDet.Item("AcumMonedero") & "|" _
                                  & drDet.Item("Costo_Unitario")
                End If
            Next


            ' The payment list is built from this document only for sales; credit notes and
            ' cancelled layaways are posted with an empty payment list.
            If vTipoPlan = "SUMA" Then

                For Each drFormaPago As DataRow In pDsDatos.Tables("FormaPago").Rows
                    ' Wallet and wallet-commission rows give "Tipo_Id|Total|MonederoTarj_Id",
                    ' where Tipo_Id is the numeric value stored in the row.
                    If drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Monedero_Electronico Or
                        drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.PagoComisionMonedero Then

                        If vListaFormasPago <> "" Then
                            vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        Else
                            vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        End If
                        vListaFormasPago += "|" & drFormaPago.Item("MonederoTarj_Id")

                        ' The card and amount for each kind are kept for the release calls; if
                        ' several rows of one kind exist, the last row's values win.
                        If drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Monedero_Electronico Then
                            vMonedero_Tarj_Id_Efe = drFormaPago.Item("MonederoTarj_Id")
                            vFormaPago_Pago_EFE = True
                            vFormaPago_Pago_Monto_EFE = drFormaPago.Item("Total")

                            ' The payment's own card is looked up only when no earlier lookup set
                            ' a card type.
                            If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Ninguno Then
                                vMonedero = Consulta_Tarjeta(WELVAVEX.AccesoTablas.TTipo_Tarjeta.MonederoElectronico, vMonedero_Tarj_Id_Efe, vEmp_Id)
                            End If
                        Else
                            vMonedero_Tarj_Id_GfC = drFormaPago.Item("MonederoTarj_Id")
                            vFormaPago_Pago_GFC = True
                            vFormaPago_Pago_Monto_GFC = drFormaPago.Item("Total")

                            If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Ninguno Then
                                vMonedero = Consulta_Tarjeta(WELVAVEX.AccesoTablas.TTipo_Tarjeta.GiftCard, vMonedero_Tarj_Id_GfC, vEmp_Id)
                            End If
                        End If

                        ' Outside coupons, a found wallet card replaces the plan and card type,
                        ' even ones taken from the header card.
                        If Not IsNothing(vMonedero) And Not pEs_Cupon Then
                            vPlan_Id = vMonedero.Plan_Id
                            vTipo_Tarjeta = vMonedero.Tipo_Tarjeta
                        End If

                    ElseIf drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Tarjeta Then
                        If vListaFormasPago <> "" Then
                            vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Numero")

                        Else
                            vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Numero")
                        End If
                        vListaFormasPago += "|" & drFormaPago.Item("MonederoTarj_Id")
                        vFormaPago_Pago = True

                        ' Only when the header had no wallet card does a card payment force the
                        ' type to Tarjeta.
                        If vTarjeta = "" Then
                            vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Tarjeta
                        End If
                    ElseIf drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Cheque Then
                        If vListaFormasPago <> "" Then
                            vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        Else
                            vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        End If

                        vListaFormasPago += "|" & drFormaPago.Item("Numero")
                        vNumero = drFormaPago.Item("Numero")
                        ' Coupons are posted with card type Cupon and an empty card id.
                        If pEs_Cupon Then
                            vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Cupon
                            vTarjeta = ""
                        End If
                    Else
                        ' Other payments give "Tipo_Id|Total|0"; for example, a row with Total 30
                        ' adds "<Tipo_Id>|30|0".
                        If vListaFormasPago <> "" Then
                            vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        Else
                            vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total")
                        End If
                        vListaFormasPago += "|0"

                    End If
                Next

                ' This check runs after the loop, so one card row anywhere in the payments flips
                ' the whole sale.
                If vFormaPago_Pago Then
                    vTipoPlan = "RESTA"
                End If

            ElseIf vTipoPlan = "RESTA" And vTipoDoc_Id = TTipoDoc.Devolucion Then

                '--------------------------------------------------------------------------------------------
                '   LA TARJETA PUEDE SER DIFERENTE A LA DE LA TRANSACCION DEVOLUCION
                '--------------------------------------------------------------------------------------------

                _Facturacion = New WELVAVEX.Facturacion.TFactura(_Transaccion.Conexion, False)
                Dim vPuntos_Ganados As Double = drEnc.Item("Puntos")

                ' The first "Devolucion" row identifies the original invoice; an empty table
                ' throws into the outer Catch.
                Dim drDev As DataRow = pDsDatos.Tables("Devolucion").Rows(0)
                Dim dsOrigen As DataSet = Nothing

                ' Payments are rebuilt from the original invoice, not from the return's own rows.
                Dim vConsulto_Origen As Boolean = _Facturacion.Consultar_Formas_Pago(drDev.Item("Emp_Id"),
                                                       drDev.Item("TipoDoc_Factura"),
                                                       drDev.Item("Suc_Factura"),
                                                       drDev.Item("Caja_Factura"),
                                                       drDev.Item("Factura_Id"))

                If vConsulto_Origen Then
                    dsOrigen = _Facturacion.Data
                Else
                    ' If the query fails, the list is the single two-field entry "1|" plus the
                    ' return total, and the loop below is skipped.
                    vListaFormasPago = "1|" & drDev.Item("Total")
                End If

                If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Tarjeta Then vTotal_Compra = vPuntos_Ganados

                If Not IsNothing(dsOrigen) Then
                    For Each drFormaPago As DataRow In dsOrigen.Tables("FormaPago").Rows
                        ' Wallet rows of the original invoice use the sale format and set the
                        ' wallet flag and amount.
                        If drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Monedero_Electronico Then      '   Como no recuerdo si se va a respetar la misma forma de pago de la orden original en la devolucion por eso lo hice asi
                            If vListaFormasPago <> "" Then
                                vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total") & "|" & drFormaPago.Item("MonederoTarj_Id")
                            Else
                                vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total") & "|" & drFormaPago.Item("MonederoTarj_Id")
                            End If

                            vFormaPago_Pago_EFE = True
                            vFormaPago_Pago_Monto_EFE = drFormaPago.Item("Total")
                            If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Ninguno Then
                                vMonedero = Consulta_Tarjeta(WELVAVEX.AccesoTablas.TTipo_Tarjeta.MonederoElectronico, drFormaPago.Item("MonederoTarj_Id"), vEmp_Id)
                                If Not IsNothing(vMonedero) Then
                                    vPlan_Id = vMonedero.Plan_Id
                                    vTipo_Tarjeta = vMonedero.Tipo_Tarjeta
                                End If
                            End If
                        ElseIf drFormaPago.Item("Tipo_Id") = WELVAVEX.AccesoTablas.TTipo_FormasPago.Tarjeta Then
                            If vListaFormasPago <> "" Then
                                vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Numero") & "|" & drFormaPago.Item("MonederoTarj_Id")
                            Else
                                vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Numero") & "|" & drFormaPago.Item("MonederoTarj_Id")
                            End If
                            vFormaPago_Pago = True

                            ' Numero must convert to Double; a non-numeric value throws, and the
                            ' outer Catch turns that into False.
                            Dim vNumeroTarjeta As Double = drFormaPago.Item("Numero")

                            ' As in the sale loop, a card is looked up only while no card type is
                            ' known yet.
                            If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.Ninguno Then
                                vMonedero = Consulta_Tarjeta(WELVAVEX.AccesoTablas.TTipo_Tarjeta.Tarjeta, drFormaPago.Item("MonederoTarj_Id"), vEmp_Id)
                                If Not IsNothing(vMonedero) Then
                                    vPlan_Id = vMonedero.Plan_Id
                                    vTipo_Tarjeta = vMonedero.Tipo_Tarjeta
                                End If
                            End If
                        Else
                            ' Other payments are added only while the card type is
                            ' MonederoElectronico; because earlier rows can change that type, row
                            ' order matters.
                            If vTipo_Tarjeta = WELVAVEX.AccesoTablas.TTipo_Tarjeta.MonederoElectronico Then
                                If vListaFormasPago <> "" Then
                                    vListaFormasPago += "," & drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total") & "|0"
                                Else
                                    vListaFormasPago = drFormaPago.Item("Tipo_Id") & "|" & drFormaPago.Item("Total") & "|0"
                                End If

                            End If
                        End If
                    Next
                End If
            End If

            ' The inner Catch reports service failures the same way as the outer one.
            Try
                Dim vUrl As String = Me._UrlApiPlanLealtad & "/Api/Tarjeta/Monedero_Acumula"
                ' The non-coupon path checks each reply's Mensaje_Error and throws so the Catch
                ' turns it into False.
                If Not pEs_Cupon Then
                    _Resultado_Acumulacion = _Lealtad.Monedero_Acumular(vUrl, _Llave, vEmp_Id, vTipoPlan, vPlan_Id, vTipo_Tarjeta, vTarjeta,
                                                vNumero, vTransaccion_Id, vListaDetalle, vListaFormasPago, vTerminal_Id,
                                                vTotal_Compra, vUsuario_Id, vCuenta_Id, vEsPuntoVenta, vEsDescomprometeSaldo, "", False)

                    If Me._Resultado_Acumulacion.Mensaje_Error <> "" Then
                        Throw New Exception(_Resultado_Acumulacion.Mensaje_Error)
                    End If

                    ' Releases are sent only for cash or credit invoices whose batch code is "EC",
                    ' "EX" or "PU".
                    If (vLoteInterfaz = "EC" Or vLoteInterfaz = "EX" Or vLoteInterfaz = "PU") And (vTipoDoc_Id = TTipoDoc.Factura_Contado Or vTipoDoc_Id = TTipoDoc.Factura_Credito) Then

                        If vFormaPago_Pago_EFE Then
                            ' Passes 7 as the order-payment type; if no matching row is found the
                            ' helper fails and the posting is reported as failed.
                            If Not Obtener_Documento_Referencia(vDocumento_Devolucion, drEnc, 7) Then
                                Throw New Exception(_MsgError)
                            End If

                            ' The reference document is sent so the service can release the wallet
                            ' amount. The reply replaces the main posting's reply in
                            ' Resultado_Acumulacion.
                            If vDocumento_Devolucion <> "" Then
                                _Resultado_Acumulacion = _Lealtad.Monedero_Acumular(vUrl, _Llave, vEmp_Id, "DESCOMPROMETE", vPlan_Id, WELVAVEX.AccesoTablas.TTipo_Tarjeta.MonederoElectronico, vMonedero_Tarj_Id_Efe,
                                                    "", "", "", "", vTerminal_Id,
                                                    vFormaPago_Pago_Monto_EFE, vUsuario_Id, 0, True, False, vDocumento_Devolucion, False)

                                If Me._Resultado_Acumulacion.Mensaje_Error <> "" Then
                                    Throw New Exception(_Resultado_Acumulacion.Mensaje_Error)
                                End If

                            End If
                        End If

                        If vFormaPago_Pago_GFC Then

                            ' Passes 11. The helper also replaces the gift-card amount with the
                            ' order payment's Pago_Total, so the released amount comes from the
                            ' database.
                            If Not Obtener_Documento_Referencia_GiftCard(vDocumento_Devolucion, vFormaPago_Pago_Monto_GFC, drEnc, 11) Then
                                Throw New Exception(_MsgError)
                            End If

                            If vDocumento_Devolucion <> "" Then
                                ' The gift-card release mirrors the wallet one but uses GiftCard
                                ' as the type and the gift card's id.
                                _Resultado_Acumulacion = _Lealtad.Monedero_Acumular(vUrl, _Llave, vEmp_Id, "DESCOMPROMETE", vPlan_Id, WELVAVEX.AccesoTablas.TTipo_Tarjeta.GiftCard, vMonedero_Tarj_Id_GfC,
                                                    "", "", "", "", vTerminal_Id,
                                                    vFormaPago_Pago_Monto_GFC, vUsuario_Id, 0, True, False, vDocumento_Devolucion, False)

                                If Me._Resultado_Acumulacion.Mensaje_Error <> "" Then
                                    Throw New Exception(_Resultado_Acumulacion.Mensaje_Error)
                                End If

                            End If
                        End If

                    End If
                Else
                    ' Coupon postings store the reply without checking Mensaje_Error, so callers
                    ' must read Resultado_Acumulacion to see a service-side error.
                    _Resultado_Acumulacion = _Lealtad.Monedero_Acumular(vUrl, _Llave, vEmp_Id, vTipoPlan, vPlan_Id, vTipo_Tarjeta, vTarjeta,
                                            vNumero, vTransaccion_Id, vListaDetalle, vListaFormasPago, vTerminal_Id,
                                            vTotal_Compra, vUsuario_Id, vCuenta_Id, vEsPuntoVenta, vEsDescomprometeSaldo, "", False)
                End If

                ' True is returned only when no exception was raised along the chosen path.
                Return True

            Catch ex As Exception
                Me._Resultado_Acumulacion.Mensaje_Error = ex.Message
                Return False
            End Try

        Catch ex As Exception
            Me._Resultado_Acumulacion.Mensaje_Error = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Joins the invoice table (A) to the order payment table (B) on company, CC, branch and order.
    ''' It filters A by the header's invoice key and B by payment type, and returns
    ''' Pago_Orden_Id_Interfaz in pDocumento_Referencia. On failure it sets _MsgError and returns
    ''' False.
    ''' </summary>
    Private Function Obtener_Documento_Referencia(ByRef pDocumento_Referencia As String, pdrEnc As DataRow, pFormaPago As Integer) As Boolean
        Try
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("B", "Pago_Orden_Id_Interfaz"))
            vQuery.From(New TFrom("Exp_Factura_Express", "A", True))
            vQuery.From(New TFrom("Exp_Orden_Pago_Par", "B", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Emp_Id")))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Suc_Id")))
            vQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("TipoDoc_Id")))
            vQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Caja_Id")))
            vQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Factura_Id")))
            vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQuery.Where(New TField("B", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_Id"))
            vQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            vQuery.Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            vQuery.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(pFormaPago))

            ' A failed open or zero rows both become errors, so a missing order payment stops the
            ' release.
            If vQuery.Open Then
                If vQuery.RowCount = 0 Then
                    Throw New Exception("No se encontro el documento relacionado")
                Else
                    ' If several order payments match, only the first row's reference is used.
                    pDocumento_Referencia = vQuery.Data.Rows(0).Item("Pago_Orden_Id_Interfaz")
                End If
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
            vQuery = Nothing
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same join and filters as Obtener_Documento_Referencia, but it also returns the order
    ''' payment's Pago_Total through pMonto.
    ''' </summary>
    Private Function Obtener_Documento_Referencia_GiftCard(ByRef pDocumento_Referencia As String, ByRef pMonto As Double, pdrEnc As DataRow, pFormaPago As Integer) As Boolean
        Try
            Dim vQuery As New TQuery(_Transaccion.Conexion)
            vQuery.Selected(New TField("B", "Pago_Orden_Id_Interfaz"))
            vQuery.Selected(New TField("B", "Pago_Total"))
            vQuery.From(New TFrom("Exp_Factura_Express", "A", True))
            vQuery.From(New TFrom("Exp_Orden_Pago_Par", "B", True))
            vQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Emp_Id")))
            vQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Suc_Id")))
            vQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("TipoDoc_Id")))
            vQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Caja_Id")))
            vQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pdrEnc.Item("Factura_Id")))
            vQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            vQuery.Where(New TField("B", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_Id"))
            vQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            vQuery.Where(New TField("B", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            vQuery.Where(New TField("B", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(pFormaPago))

            If vQuery.Open Then
                If vQuery.RowCount = 0 Then
                    Throw New Exception("No se encontro el documento relacionado")
                Else
                    pDocumento_Referencia = vQuery.Data.Rows(0).Item("Pago_Orden_Id_Interfaz")
                    ' pMonto is overwritten only when a row is found; on failure the caller's
                    ' amount is left unchanged.
                    pMonto = vQuery.Data.Rows(0).Item("Pago_Total")
                End If
            Else
                Throw New Exception(vQuery.MSG_Error)
            End If
            vQuery = Nothing
            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' If the call throws, the exception is passed on, and the calling Catch reports it in
    ''' Mensaje_Error.
    ''' </summary>
    Private Function Consulta_Tarjeta(pTipo_Tarjeta As Integer, pTarjeta As String, pEmp_Id As Integer) As WELVAVEX.PlanLealtad.TarjetaModel
        ' The client's return value replaces this model, and callers treat a Nothing result as
        ' "card not found".
        Dim vTarjeta As New WELVAVEX.PlanLealtad.TarjetaModel

        Try
            ' Passes False and 0 as the last two lookup arguments.
            Dim vUrl As String = Me._UrlApiPlanLealtad & "/Api/Tarjeta/Consulta_Tarjeta"
            vTarjeta = _Lealtad.Consulta_Tarjeta(vUrl, _Llave, pEmp_Id, pTipo_Tarjeta, pTarjeta, False, 0)
        Catch ex As Exception
            Throw
        End Try

        Return vTarjeta

    End Function

End Class
