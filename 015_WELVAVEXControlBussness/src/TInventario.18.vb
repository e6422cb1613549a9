' Exposes inventory operations as thin wrappers over data-access classes: deposits and
' withdrawals, manual stock adjustments, demand records, and client and carrier guide headers.
' Every method runs the same sequence. ValidarConexion is called with the given connection string,
' a fresh data object is built on the inherited _Transaccion.Conexion, one operation runs on it,
' and a Finally block closes that connection. Results come back as values, not exceptions: strings
' hold an error text or stay empty, inserts prefix the new key with "ID:", DataSet queries wrap
' errors via GenereDSError, and single-record reads return Nothing. No connection stays open
' between calls.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Inventario

Partial Public Class TInventario
    Inherits TControlBusiness

#Region "Deposito Retiro"
    ''' <summary>
    ''' Returns the dashboard DataSet from TPedidoEspecial.ListaDashboardInvWeb. There is no Else
    ''' for a failed ValidarConexion, unlike the Demanda and guide list methods. So an invalid
    ''' connection yields Nothing rather than an error DataSet, and callers must check for both.
    ''' </summary>
    Public Function PedidoEsp_ListaDashboardInvWeb(ByVal pConexion As String, pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                ' Each call creates its own data object. Only the connection is shared across
                ' methods, through the inherited _Transaccion.
                Dim oData As New TPedidoEspecial(_Transaccion.Conexion)

                ' ListaDashboardInvWeb reports success as a Boolean and leaves its rows in
                ' oData.Data. On False, the text in MSG_Error becomes an error DataSet.
                If oData.ListaDashboardInvWeb(pParam) Then
                    oDs = oData.Data
                Else
                    ' GenereDSError turns a message into a DataSet, so callers read errors from
                    ' the same return type as results.
                    oDs = GenereDSError(oData.MSG_Error)
                End If
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            ' Runs on every path, including after ValidarConexion returns False, so Close is
            ' called on whatever connection _Transaccion holds at that moment.
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Passes the filter to TDepositoRetiro.List_Retiros_Aplicados and returns its TRegDataSet as
    ''' given. An invalid connection and any exception both produce Nothing, and the exception text
    ''' is discarded, so the caller cannot tell these cases apart.
    ''' </summary>
    Public Function List_Retiros_Aplicados(ByVal pConexion As String, ByVal pParam As ParamFilter) As TRegDataSet
        Dim oReg As TRegDataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TDepositoRetiro(_Transaccion.Conexion)
                oReg = oData.List_Retiros_Aplicados(pParam)
            End If

        Catch ex As Exception
            oReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg

    End Function


    ''' <summary>
    ''' Inserts a deposit or withdrawal record and reports the outcome in one string. On success the
    ''' result is "ID:" followed by the Deposito_Id that oData.Col holds after Insert, so an id of
    ''' 57 gives "ID:57". Otherwise it is MSG_Error, "Conexión inválida!" or the exception message.
    ''' </summary>
    Public Function Insert_Deposito_Retiro(ByVal pConexion As String, pDatos As TRegDepositoRetiro) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TDepositoRetiro(_Transaccion.Conexion)
                ' Col is assigned before Insert runs, and the new key is read back from Col
                ' afterwards.
                oData.Col = pDatos
                If oData.Insert() Then
                    result = "ID:" & oData.Col.Deposito_Id.ToString
                Else
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexión inválida!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Returns whatever text TDepositoRetiro.Consultar_Info_Sucursal yields for the company and
    ''' branch pair. Error texts share the same return channel, so a caller can tell "Conexión
    ''' inválida!" or an exception message from a real result only by its content.
    ''' </summary>
    Public Function Consultar_Info_Sucursal(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TDepositoRetiro(_Transaccion.Conexion)
                result = oData.Consultar_Info_Sucursal(pEmp_Id, pSuc_Id)
            Else
                result = "Conexión inválida!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

#End Region


#Region "Stock Ajuste Manual"
    ''' <summary>
    ''' Inserts a manual stock adjustment and, when that succeeds, reloads it through
    ''' TDepositoRetiro.List_RetiroManual, so the caller gets the stored rows in one call. Failures
    ''' leave oReg as the TRegDataSet created here, with only msgError set, rather than Nothing.
    ''' </summary>
    Public Function Insert_Deposito_AjusteManual(ByVal pConexion As String, pDatos As TRegDepositoAjusteManual) As TRegDataSet
        Dim oReg As New TRegDataSet

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TDepositoRetiro_AjusteManual(_Transaccion.Conexion)
                oData.Col = pDatos
                If oData.Insert() Then
                    ' The second data object is built on the same _Transaccion.Conexion, so the
                    ' reload runs before the Finally closes it.
                    Dim oData2 As New TDepositoRetiro(_Transaccion.Conexion)
                    ' Emp_Id, Suc_Id, Tipo and Moneda_id come from the caller's pDatos. Ajuste_Id
                    ' is read from oData.Col after Insert, so it carries whatever key Insert left
                    ' there.
                    oReg = oData2.List_RetiroManual(pDatos.Emp_Id, pDatos.Suc_Id, oData.Col.Ajuste_Id, pDatos.Tipo, pDatos.Moneda_id)
                Else
                    ' When Insert fails, no reload happens and the error text is the only content
                    ' of the returned object.
                    oReg.msgError = oData.MSG_Error
                End If
            Else
                oReg.msgError = "Conexión inválida!"
            End If

        Catch ex As Exception
            oReg.msgError = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg
    End Function
#End Region

#Region "Demanda"


    ''' <summary>
    ''' Inserts demand rows for one company and branch. The keys go into oData.Col and the rows into
    ''' oData.Data, and both are set before Insert runs. An empty string means success; any other
    ''' text is the error message.
    ''' </summary>
    Public Function Inv_Demanda_Insert(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pDatos As DataSet) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TDemanda(_Transaccion.Conexion)
                ' The company and branch come from the parameters, not from pDatos.
                oData.Col.Emp_Id = pEmp_Id
                oData.Col.Suc_Id = pSuc_Id

                oData.Data = pDatos

                ' Only a failure writes result. On success it stays the empty string set above,
                ' which is how callers recognise success.
                If Not oData.Insert() Then
                    result = oData.MSG_Error
                End If
            Else
                ' This section returns "Conexion invalid!", while the deposit methods return
                ' "Conexión inválida!"; callers matching on text must accept both.
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result

    End Function

    ''' <summary>
    ''' Updates a demand record from the caller's TRegDemanda through Modify. Returns an empty
    ''' string on success, otherwise the error text.
    ''' </summary>
    Public Function Inv_Demanda_Update(ByVal pConexion As String, pDatos As TRegDemanda) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TDemanda(_Transaccion.Conexion)
                oData.Col = pDatos

                If Not oData.Modify() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Deletes a demand by Demanda_Id alone. The guide deletes below instead need company, branch
    ''' and guide id together.
    ''' </summary>
    Public Function Inv_Demanda_Delete(ByVal pConexion As String, pDemanda_Id As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TDemanda(_Transaccion.Conexion)
                oData.Col.Demanda_Id = pDemanda_Id
                If Not oData.Remove() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Loads one demand by key. Nothing is returned when the connection is invalid, when ListKey
    ''' returns False and when an exception occurs, and these cases cannot be told apart.
    ''' </summary>
    Public Function Inv_Demanda_ListKey(ByVal pConexion As String, pDemanda_Id As Long) As TRegDemanda
        Dim oReg As TRegDemanda = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TDemanda(_Transaccion.Conexion)
                oData.Col.Demanda_Id = pDemanda_Id
                ' The returned record is oData.Col as it stands after ListKey returns True, with
                ' the Demanda_Id set just before.
                If oData.ListKey() Then
                    oReg = oData.Col
                End If
            End If

        Catch ex As Exception
            oReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg

    End Function

    ''' <summary>
    ''' Lists demand rows for the filter. Each path returns either oData.Data or the result of
    ''' GenereDSError, including an invalid connection, so callers inspect the DataSet itself for
    ''' the error.
    ''' </summary>
    Public Function Inv_Demanda_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TDemanda(_Transaccion.Conexion)
                If oData.List(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If
            Else
                oDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs

    End Function

#End Region

#Region "Guia Cliente Encabezado"


    ''' <summary>
    ''' Inserts a client guide header. On success the result is "ID:" plus the Guia_Id read from Col
    ''' after Insert, for example "ID:1203"; otherwise it is the error text.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Insert(ByVal pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                oData.Col = pDatos

                If oData.Insert() Then
                    result = "ID:" & oData.Col.Guia_Id.ToString
                Else
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Col receives the caller's record as it is. Unlike Delete and ListKey, no key field is set
    ''' separately here.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Update(ByVal pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                oData.Col = pDatos

                If Not oData.Modify() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' A client guide is addressed by three values, Emp_Id, Suc_Id and Guia_Id, which are all set
    ''' on Col before Remove runs.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                oData.Col.Emp_Id = pEmp_Id
                oData.Col.Suc_Id = pSuc_Id
                oData.Col.Guia_Id = pGuia_Id

                If Not oData.Remove() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Reads one client guide header by its three-part key. Returns Nothing when the connection is
    ''' invalid, when ListKey returns False, or when an exception is thrown.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As TRegGuiaClienteEncabezado
        Dim oReg As TRegGuiaClienteEncabezado = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)

                oData.Col.Emp_Id = pEmp_Id
                oData.Col.Suc_Id = pSuc_Id
                oData.Col.Guia_Id = pGuia_Id

                If oData.ListKey() Then
                    oReg = oData.Col
                End If

            End If
        Catch ex As Exception
            oReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg
    End Function

    ''' <summary>
    ''' This method and the Consultar, ConsultarDocumentos, Imprimir, ConsultarDocumentosRecibo and
    ''' ConsultarDocumentosDetalle methods below share one shape. They differ only in which
    ''' TGuiaClienteEncabezado query they call, and each wraps a False result or an exception with
    ''' GenereDSError.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.List(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Runs the Consultar query. This and the following query methods report an invalid connection
    ''' as "Conexión inválida!", while List above uses "Conexion invalid!".
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Consultar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.Consultar(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Returns the DataSet that ConsultarDocumentos fills, under the same error rules as Consultar.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.ConsultarDocumentos(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Returns whatever DataSet Imprimir fills for the filter; failures arrive as an error DataSet,
    ''' not as an exception.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_Imprimir(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.Imprimir(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Same pattern, calling ConsultarDocumentosRecibo.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosRecibo(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.ConsultarDocumentosRecibo(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Passes both string arrays and the filter to TGuiaClienteEncabezado.Liquida_Guias as given;
    ''' no length or null check happens here. Returns an empty string on success, otherwise the
    ''' error text.
    ''' </summary>
    Public Function Liquida_Guias(ByVal pConexion As String, pGuiaTransportista As String(), pGuiaCliente As String(), ByVal pParam As ParamFilter) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                ' Only the Boolean and MSG_Error from Liquida_Guias reach the caller; nothing else
                ' it produces is returned.
                If Not oData.Liquida_Guias(pGuiaTransportista, pGuiaCliente, pParam) Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Same pattern, calling ConsultarDocumentosDetalle.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ConsultarDocumentosDetalle(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                If oData.ConsultarDocumentosDetalle(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' DesAplicar runs on the caller's record placed in Col, with the same empty-string-or-error
    ''' rule as Update.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_DesAplicar(ByVal pConexion As String, pDatos As TRegGuiaClienteEncabezado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                oData.Col = pDatos

                If Not oData.DesAplicar() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Sets the three-part key and returns the text from ObtenerGuiaTransportista directly. Error
    ''' texts use the same string, so callers must tell a result from "Conexión inválida!" or an
    ''' exception message by its content.
    ''' </summary>
    Public Function Inv_Guia_Cliente_Encabezado_ObtenerGuiaTransportista(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim oData As New TGuiaClienteEncabezado(_Transaccion.Conexion)
                With oData.Col
                    .Emp_Id = pEmp_Id
                    .Suc_Id = pSuc_Id
                    .Guia_Id = pGuia_Id
                End With
                ' The With block above must finish before this call, because the key is read from
                ' Col.
                result = oData.ObtenerGuiaTransportista()
            Else
                result = "Conexión inválida!"
            End If
        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function
#End Region

#Region "Guia Transportista Encabezado"


    ''' <summary>
    ''' Mirrors the client guide insert: success gives "ID:" plus the Guia_Id left in Col, so a
    ''' Guia_Id of 88 gives "ID:88".
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Insert(ByVal pConexion As String, pDatos As TRegGuiaTransportistaEncabezado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                oData.Col = pDatos

                If oData.Insert() Then
                    result = "ID:" & oData.Col.Guia_Id.ToString
                Else
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Updates a carrier guide header from the caller's record through Modify. Returns an empty
    ''' string on success.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Update(ByVal pConexion As String, pDatos As TRegGuiaTransportistaEncabezado) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                oData.Col = pDatos

                If Not oData.Modify() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Uses the same three-part key, Emp_Id, Suc_Id and Guia_Id, as the client guide delete.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Delete(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As String
        Dim result As String = ""

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                oData.Col.Emp_Id = pEmp_Id
                oData.Col.Suc_Id = pSuc_Id
                oData.Col.Guia_Id = pGuia_Id

                If Not oData.Remove() Then
                    result = oData.MSG_Error
                End If
            Else
                result = "Conexion invalid!"
            End If

        Catch ex As Exception
            result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try


        Return result
    End Function

    ''' <summary>
    ''' Follows the client ListKey rule: Nothing on an invalid connection, on a False from ListKey,
    ''' or on an exception.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_ListKey(ByVal pConexion As String, pEmp_Id As Integer, pSuc_Id As Integer, pGuia_Id As Long) As TRegGuiaTransportistaEncabezado
        Dim oReg As TRegGuiaTransportistaEncabezado = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)

                oData.Col.Emp_Id = pEmp_Id
                oData.Col.Suc_Id = pSuc_Id
                oData.Col.Guia_Id = pGuia_Id

                If oData.ListKey() Then
                    oReg = oData.Col
                End If

            End If
        Catch ex As Exception
            oReg = Nothing
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oReg
    End Function

    ''' <summary>
    ''' List, Consultar and ConsultarDocumentos for carrier guides follow the client-guide pattern.
    ''' List reports "Conexion invalid!", while the two query methods below report "Conexión
    ''' inválida!".
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                If oData.List(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Returns the Consultar DataSet, or an error DataSet from GenereDSError on any failure.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_Consultar(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                If oData.Consultar(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function

    ''' <summary>
    ''' Returns the ConsultarDocumentos DataSet under the same rules; the Finally closes the shared
    ''' connection here too.
    ''' </summary>
    Public Function Inv_Guia_Transportista_Encabezado_ConsultarDocumentos(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim oDs As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then

                Dim oData As New TGuiaTransportistaEncabezado(_Transaccion.Conexion)
                If oData.ConsultarDocumentos(pParam) Then
                    oDs = oData.Data
                Else
                    oDs = GenereDSError(oData.MSG_Error)
                End If

            Else
                oDs = GenereDSError("Conexión inválida!")
            End If
        Catch ex As Exception
            oDs = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return oDs
    End Function
#End Region

End Class
