Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoTablas.ParamFilter
Imports WELVAVEX.AccesoTablas.TParamFilter
Imports Welvavex.Parametros

''' <summary>
''' Each public function is self-contained: it takes the connection string itself, gates on
''' ValidarConexion, does one operation and closes both connections before it returns, so the
''' functions can be called in any order and none relies on state left by an earlier call.
''' </summary>
Public Class TCuentasXCobrar
    Inherits WELVAVEX.ControlBussness.TControlBusiness


    ''' <summary>
    ''' The billing transaction shared by all functions of an instance. Its Conexion is closed in
    ''' every function's Finally block, even in functions that never handed it to a data object.
    ''' </summary>
    Protected _Transaccion_FAS As TTransaction

#Region "Contructores"

    ''' <summary>
    ''' The base constructor receives GalvoVel.CuentasXCobrar, while the billing transaction is
    ''' built from the text of GalvoVel.Facturacion with an empty second argument. Both must exist
    ''' before any function runs, because every Finally block closes both connections.
    ''' </summary>
    Public Sub New()
        MyBase.New(GalvoVel.CuentasXCobrar)
        _Transaccion_FAS = New TTransaction(GalvoVel.Facturacion.ToString, "")
    End Sub

#End Region

#Region "Recibos de CxC"

    ''' <summary>
    ''' Returns an empty string on success. Otherwise it returns the data object's MSG_Error, the
    ''' fixed text "Conexion invalid!" when ValidarConexion rejects pConexion, or the exception
    ''' message, so callers test the result for emptiness.
    ''' </summary>
    Public Function cxc_Recibos_Insert(ByVal pConexion As String, _
        ByVal pDatos As TRegRecibo) As String

        Dim _Error As String = ""

        Try

            ' When ValidarConexion returns False, no data object is built and only the fixed error
            ' text is produced; the same gate opens every function that takes pConexion.
            If ValidarConexion(pConexion) = True Then
                ' Insert and Reimpresion build the receipt object over the receivables connection
                ' plus the billing transaction. Update, Delete, ListKey and List work on the
                ' billing connection, and every data method reads the billing transaction, so it
                ' is passed to each of them.
                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                x.Col = pDatos
                ' Insert reports failure only through its Boolean result, and MSG_Error is read
                ' only in that case; on success it is ignored.
                If Not x.Insert() Then
                    _Error = x.MSG_Error
                End If
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            ' The Finally block runs on success, on failure and after an exception alike, closing
            ' both connections whichever one the data object used. The same two Close calls end
            ' every function below.
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Same contract as Insert, but the whole TRegRecibo is assigned to Col before Modify, so
    ''' Modify works from every field the caller supplied.
    ''' </summary>
    Public Function cxc_Recibos_Update(ByVal pConexion As String, _
ByVal pDatos As TRegRecibo) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) = True Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                x.Col = pDatos
                If Not x.Modify() Then
                    _Error = x.MSG_Error
                End If
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Only Empresa, Tipo and Numero are set on the fresh Col before Remove, so those three values
    ''' alone identify the receipt to delete.
    ''' </summary>
    Public Function cxc_Recibos_Delete(ByVal pConexion As String, _
        ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) = True Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                x.Col.Empresa = pEmpresa
                x.Col.Tipo = pTipo
                x.Col.Numero = pNumero

                If Not x.Remove Then
                    _Error = x.MSG_Error
                End If
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Looks up one receipt by Empresa, Tipo and Numero and returns the Col that ListKey filled.
    ''' _Res is assigned only when ListKey returns True and is set to Nothing on an exception. A
    ''' rejected connection or a lookup that returns False leaves _Res at its default, with no error
    ''' text, so callers must check the result themselves.
    ''' </summary>
    Public Function cxc_Recibos_ListKey(ByVal pConexion As String, _
        ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As TRegRecibo


        Dim _Res As TRegRecibo

        Try
            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                With x.Col
                    .Empresa = pEmpresa
                    .Tipo = pTipo
                    .Numero = pNumero
                End With
                If x.ListKey Then
                    _Res = x.Col
                End If
            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

    ''' <summary>
    ''' Identifies the receipt by Emp_Id, Sucursal and Caja_ID as well as Tipo and Numero, whereas
    ''' ListKey keys on Empresa. The record filled by List_Recibo_Reimprimir is returned, with the
    ''' same no-message rules as ListKey.
    ''' </summary>
    Public Function cxc_Recibos_Reimpresion(ByVal pConexion As String, _
        ByVal pEmpresa As Int64, ByVal pSucursal As Int64, ByVal pCaja_id As Int64, _
        ByVal pTipo As Int64, ByVal pNumero As String) As TRegRecibo

        Dim _Res As TRegRecibo

        Try
            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                With x.Col
                    .Emp_Id = pEmpresa
                    .Sucursal = pSucursal
                    .Caja_ID = pCaja_id
                    .Tipo = pTipo
                    .Numero = pNumero
                End With
                If x.List_Recibo_Reimprimir() Then
                    _Res = x.Col
                End If
            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

    ''' <summary>
    ''' Returns the DataSet that List leaves in x.Data on success. Each failure path, including a
    ''' rejected connection, returns a DataSet built by GenereDSError rather than Nothing, so
    ''' callers receive an object to inspect.
    ''' </summary>
    Public Function cxc_Recibos_List(ByVal pConexion As String, _
        ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                ' The filter's Empresa, TipoDoc and Id_String are copied onto Col, and pParam is
                ' also passed to List, so the key reaches the data object both ways.
                x.Col.Empresa = pParam.Empresa
                x.Col.Tipo = pParam.TipoDoc
                x.Col.Numero = pParam.Id_String
                If x.List(pParam) Then
                    _Ds = x.Data
                Else
                    _Ds = GenereDSError(x.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Lists the invoices a receipt can be applied to, routed by the configured financial
    ''' interface. For Alegra the list comes from the billing connection; for the SAP kinds it comes
    ''' from the main connection via ListFacturas_SAP.
    ''' </summary>
    Public Function cxc_Recibos_ListFacturas(ByVal pConexion As String, _
        ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                ' General parameters are loaded over the main connection on every call, with no
                ' caching. If Load returns False the Select is skipped and _Ds stays Nothing, so
                ' the caller gets Nothing rather than an error DataSet.
                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            ' The receipt object is built here on the billing connection with no
                            ' transaction. ListFacturas returns the DataSet directly, so Nothing
                            ' stands for failure and MSG_Error then holds the reason.
                            Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion)
                            _Ds = x.ListFacturas(pParam)
                            If IsNothing(_Ds) Then
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                        ' The N8 and SYSCOM_XML_JE branches assign nothing, and Select Case in
                        ' Visual Basic does not fall through into the next branch, so for those
                        ' interfaces the function returns Nothing.
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        ' The three SAP kinds share one branch that builds the receipt object on
                        ' the main connection, not the billing one, and calls ListFacturas_SAP,
                        ' applying the same Nothing-means-failure rule as the Alegra branch.
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                            _Ds = x.ListFacturas_SAP(pParam)
                            If IsNothing(_Ds) Then
                                _Ds = GenereDSError(x.MSG_Error)
                            End If

                    End Select

                End If

            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Returns the next receipt number for pEmp_id, with -1 as the failure value. Traced through
    ''' the code: with Alegra configured, the value is whatever SiguienteReciboID returns; with any
    ''' SAP kind it is always 1, whatever the company; with N8 or SYSCOM_XML_JE, a failed parameter
    ''' load, a rejected connection or an exception it stays -1.
    ''' </summary>
    Public Function siguienteReciboId(ByVal pConexion As String, ByVal pEmp_id As Integer) As Integer

        Dim _siguiente As Integer = -1

        Try

            If ValidarConexion(pConexion) Then
                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                            _siguiente = x.SiguienteReciboID(pEmp_id)
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de contator
                        Case TTipoInterfaz.SYSCOM_XML_JE
                            '' es codigo para la interfaz siexcom 
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            _siguiente = 1
                    End Select


                End If


            End If


        Catch ex As Exception
            _siguiente = -1
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _siguiente

    End Function

    ''' <summary>
    ''' Unlike siguienteReciboId, this loads no parameters and does no routing. Once the connection
    ''' is accepted, it asks a receipt object, built on the main connection with the billing
    ''' transaction, for the next note number, and it returns -1 on a rejected connection or an
    ''' exception.
    ''' </summary>
    Public Function siguienteNotaId(ByVal pConexion As String, ByVal pEmp_id As Integer) As Integer

        Dim _siguiente As Integer = -1

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                _siguiente = x.SiguienteNotaID(pEmp_id)


            End If


        Catch ex As Exception
            _siguiente = -1
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _siguiente

    End Function

    ''' <summary>
    ''' Same flow as siguienteNotaId, delegating to SiguienteNotaDebitoID. -1 is the only failure
    ''' signal the caller receives.
    ''' </summary>
    Public Function siguienteNotaDebitoId(ByVal pConexion As String, ByVal pEmp_id As Integer) As Integer

        Dim _siguiente As Integer = -1

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                _siguiente = x.SiguienteNotaDebitoID(pEmp_id)


            End If


        Catch ex As Exception
            _siguiente = -1
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _siguiente

    End Function

    ''' <summary>
    ''' Applies a receipt together with two note records, Col_Nota and Col_NotaMora. pCuenta,
    ''' pDescripcion, pCuenta_Nota and pCuenta_NotaMora go straight to Aplicar unchanged. Returns ""
    ''' on plain success, the error text on failure, or an "ID:" text produced during the apply.
    ''' </summary>
    Public Function AplicarRecibo(ByVal pConexion As String, _
ByVal pDatos As TRegRecibo, ByVal pRegNotas As TRegCxCNotas, _
 ByVal pCuenta As String, ByVal pDescripcion As String, _
 ByVal pCuenta_Nota As Integer, ByVal pRegNotaMora As TRegCxCNotas, ByVal pCuenta_NotaMora As Integer) As String

        Dim _Error As String = ""

        Try
            ' _Ok starts as "NA" and is passed to Aplicar, which can replace it. Only the text
            ' left in it afterwards decides whether something other than the empty success string
            ' is returned.
            Dim _Ok As String = "NA"

            If ValidarConexion(pConexion) Then

                Dim x1 As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)
                x1.Col = pDatos
                x1.Col_Nota = pRegNotas
                x1.Col_NotaMora = pRegNotaMora

                ' Col, Col_Nota and Col_NotaMora are all set before Aplicar runs; Aplicar receives
                ' the receipt and the notes through these properties only, not as arguments.
                If Not x1.Aplicar(pCuenta, pDescripcion, pCuenta_Nota, pCuenta_NotaMora, _Ok) Then
                    _Error = x1.MSG_Error
                Else
                    ' Contains returns a Boolean, which ToString and ToUpper turn into "TRUE" or
                    ' "FALSE". The If converts that text back to Boolean, so the branch runs
                    ' exactly when _Ok contains "ID:". Contains is case-sensitive, so "id:" would
                    ' not match. Example: if Aplicar leaves _Ok as "ID:42" the caller gets
                    ' "ID:42"; if it stays "NA" the caller gets "". Recibo_Obtener_Cuenta_Id uses
                    ' the same prefix for its success text.
                    If _Ok.Contains("ID:").ToString.ToUpper Then
                        _Error = _Ok
                    End If
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Applies a receipt through Aplicar_LDCOM over the main connection only, without the billing
    ''' transaction. Returns "" on success or the error text, as the other string-returning
    ''' functions do.
    ''' </summary>
    Public Function AplicarReciboLDCOM(ByVal pConexion As String, _
           ByVal pDatos As TRegRecibo) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x1 As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                x1.Col = pDatos

                If Not x1.Aplicar_LDCOM() Then
                    _Error = x1.MSG_Error
                End If
                x1 = Nothing
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Lists the credit notes linked to one document, keyed by Emp_Id, tipodoc and Numero on the
    ''' billing connection. The result comes back in x.Data, or as an error DataSet when the lookup
    ''' returns False.
    ''' </summary>
    Public Function cxc_Recibos_Obtener_Lista_Notas_Credito(ByVal pConexion As String, _
        ByVal pEmp_Id As Integer, _
       ByVal pTipoDoc As Integer, ByVal pNumero As String) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion_FAS.Conexion)
                With x.Col
                    .Emp_Id = pEmp_Id
                    .tipodoc = pTipoDoc
                    .Numero = pNumero

                End With

                If x.Obtener_Notas_Credito_Asociadas Then
                    _Ds = x.Data
                Else
                    _Ds = GenereDSError(x.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Takes no connection string and does not call ValidarConexion, so it runs on the connections
    ''' as the instance holds them. On success it returns "ID:" followed by MSG_Error, which here
    ''' carries the found value rather than an error; on failure it returns the bare MSG_Error.
    ''' Callers tell the two apart by the "ID:" prefix, as AplicarRecibo does.
    ''' </summary>
    Public Function Recibo_Obtener_Cuenta_Id(ByVal pCadena_Id As Integer, ByVal pCuenta As String) As String

        Dim _Error As String = ""

        Try

            Dim x1 As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion, _Transaccion_FAS)

            ' pCadena_Id and pCuenta are passed straight to Obtener_Cuenta_Id; this function adds
            ' nothing to them apart from the prefix on the returned text.
            If Not x1.Obtener_Cuenta_Id(pCadena_Id, pCuenta) Then
                _Error = x1.MSG_Error
            Else
                _Error = "ID:" & x1.MSG_Error
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

#Region "Proceso de Servicios Exteriores"

    ''' <summary>
    ''' Loads one external-service receipt keyed by company, branch, cash register and receipt
    ''' number. GetReciboServicioExterno also receives the authorizer, the service and the voiding
    ''' flag. Unlike the print functions below, this does not set Tipo, and every failure path
    ''' returns an error DataSet.
    ''' </summary>
    Public Function Obtiene_ReciboServicioExterno(ByVal pConexion As String, _
                                                   ByVal pEmp_Id As String, _
                                                   ByVal pSuc_Id As Integer, _
                                                   ByVal pCaja_Id As Integer, _
                                                   ByVal pRecibo_Id As Long, _
                                                   ByVal pAutorizador_Id As Integer, _
                                                   ByVal pServicio_Id As Integer, _
                                                   ByVal pAnulacion_Recibo As Boolean) As System.Data.DataSet

        Dim _Ds As System.Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x
                    .Col.Empresa = pEmp_Id
                    .Col.Sucursal = pSuc_Id
                    .Col.Caja_ID = pCaja_Id
                    .Col.Numero = pRecibo_Id
                    If .GetReciboServicioExterno(pAutorizador_Id, pServicio_Id, pAnulacion_Recibo) Then
                        _Ds = .Data
                    Else
                        _Ds = GenereDSError(x.MSG_Error)
                    End If
                End With
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Builds print data for an external-service receipt. _Ds starts as Nothing and is replaced
    ''' only when Imprimir_ServicioExterno_Alo returns True, so a rejected connection or a False
    ''' result returns Nothing with no message; only an exception yields an error DataSet.
    ''' </summary>
    Public Function Impresion_ServicioExterno_Alo(ByVal pConexion As String, _
                                                  ByVal pEmp_Id As String, _
                                                   ByVal pSuc_Id As Integer, _
                                                   ByVal pCaja_Id As Integer, _
                                                   ByVal pRecibo_Id As Long, _
                                                   ByVal pReimpresion As Boolean) As System.Data.DataSet

        Dim _Ds As System.Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                    ' Tipo is fixed at 3 here and in the BN, TeleDolar and Local print functions,
                    ' so callers cannot choose it; the other key fields come from the parameters.
                    .Tipo = 3
                    ' The print call sits inside the With block after every key field is set, so
                    ' it sees the complete key; pReimpresion is forwarded unchanged.
                    If x.Imprimir_ServicioExterno_Alo(pReimpresion) Then
                        _Ds = x.Data
                    End If
                End With
                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Same flow and same Nothing-on-failure rule as the Alo variant, but with no reprint flag:
    ''' Imprimir_ServicioExterno_BN takes no argument and reads its key from Col.
    ''' </summary>
    Public Function Impresion_ServicioExterno_BN(ByVal pConexion As String, _
                                                    ByVal pEmp_Id As String, _
                                                    ByVal pSuc_Id As Integer, _
                                                    ByVal pCaja_Id As Integer, _
                                                    ByVal pRecibo_Id As Long) As System.Data.DataSet

        Dim _Ds As System.Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                    .Tipo = 3
                    If x.Imprimir_ServicioExterno_BN() Then
                        _Ds = x.Data
                    End If
                End With
                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Same flow as the Alo variant, forwarding pReimpresion to Imprimir_ServicioExterno_TeleDolar.
    ''' A rejected connection or a False result returns Nothing, and an exception returns an error
    ''' DataSet.
    ''' </summary>
    Public Function Impresion_ServicioExterno_TeleDolar(ByVal pConexion As String, _
                                                       ByVal pEmp_Id As String, _
                                                       ByVal pSuc_Id As Integer, _
                                                       ByVal pCaja_Id As Integer, _
                                                       ByVal pRecibo_Id As Long, _
                                                       ByVal pReimpresion As Boolean) As System.Data.DataSet

        Dim _Ds As System.Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                    .Tipo = 3
                    If x.Imprimir_ServicioExterno_TeleDolar(pReimpresion) Then
                        _Ds = x.Data
                    End If
                End With
                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Same flow as the Alo variant, forwarding pReimpresion to Imprimir_ServicioExterno_Local,
    ''' with the same fixed Tipo of 3 and the same return rules.
    ''' </summary>
    Public Function Impresion_ServicioExterno_Local(ByVal pConexion As String, _
                                                          ByVal pEmp_Id As String, _
                                                          ByVal pSuc_Id As Integer, _
                                                          ByVal pCaja_Id As Integer, _
                                                          ByVal pRecibo_Id As Long, _
                                                          ByVal pReimpresion As Boolean) As System.Data.DataSet

        Dim _Ds As System.Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                    .Tipo = 3
                    If x.Imprimir_ServicioExterno_Local(pReimpresion) Then
                        _Ds = x.Data
                    End If
                End With
                x = Nothing

            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds
    End Function

    ''' <summary>
    ''' Hands a whole DataTable to InsertReciboServExterno instead of a typed record. No field of
    ''' Col is set, so the table must carry all the receipt data the insert needs.
    ''' </summary>
    Public Function Recibo_ServExterno_Insert(ByVal pConexion As String, _
                                   ByVal pReciboServExterno As DataTable) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)

                If Not x.InsertReciboServExterno(pReciboServExterno) Then
                    _Error = x.MSG_Error
                End If

                x = Nothing
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Changes a receipt's state: pEstado is passed as an argument to UpdateEstadoCxCRecibo, while
    ''' the voiding details travel on Col. Returns "" on success or the error text.
    ''' </summary>
    Public Function Recibo_CxC_UpdateEstado(ByVal pConexion As String, _
                                                ByVal pEmp_Id As Integer, _
                                                ByVal pSuc_Id As Integer, _
                                                ByVal pCaja_Id As Integer, _
                                                ByVal pRecibo_Id As Long, _
                                                ByVal pEstado As String, _
                                                ByVal pUsuario_Id As Integer, _
                                                ByVal pCierre_Id As Long, _
                                                ByVal pCaja_Id_Anula As Integer, _
                                                ByVal pCierre_Id_Anula As Long) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                    ' pUsuario_Id is stored only as Usuario_Anula. The branch id fills both
                    ' Sucursal and SucursalAnula, whereas the voiding cash register and closing
                    ' come from their own parameters, so a voiding can be recorded on another
                    ' register but not on another branch.
                    .Usuario_Anula = pUsuario_Id
                    .Cierre_Id = pCierre_Id
                    .SucursalAnula = pSuc_Id
                    .CajaAnula = pCaja_Id_Anula
                    .CierreAnula = pCierre_Id_Anula
                End With

                If Not x.UpdateEstadoCxCRecibo(pEstado) Then
                    _Error = x.MSG_Error
                End If

                x = Nothing
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Reads one receipt by company, branch, cash register and number into x.Data. As in the print
    ''' functions, a rejected connection or a False result returns Nothing, and only an exception
    ''' returns an error DataSet.
    ''' </summary>
    Public Function Recibo_CxC_ListKey(ByVal pConexion As String, _
                                                   ByVal pEmp_Id As Integer, _
                                                   ByVal pSuc_Id As Integer, _
                                                ByVal pCaja_Id As Integer, _
                                                ByVal pRecibo_Id As Long) As System.Data.DataSet

        Dim _Ds As Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                End With

                If x.CxCRecibo_ListKey() Then
                    _Ds = x.Data
                End If

                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' pRecibo_Id is an Integer here but a Long in Recibo_CxC_ListKey, so receipt numbers above
    ''' 2,147,483,647 cannot be passed to this function or to Actualiza_Recibo_ServExterno. The
    ''' return rules match Recibo_CxC_ListKey.
    ''' </summary>
    Public Function CxCRecibo_ServExterno_ListKey(ByVal pConexion As String, _
                                                   ByVal pEmp_Id As Integer, _
                                                   ByVal pSuc_Id As Integer, _
                                                   ByVal pCaja_Id As Integer, _
                                                   ByVal pRecibo_Id As Integer) As System.Data.DataSet

        Dim _Ds As Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                End With


                If x.CxCRecibo_ServExterno_ListKey() Then
                    _Ds = x.Data
                End If

                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Reports the outcome only as a Boolean. False covers a rejected connection, a False result
    ''' from Actualiza_Recibo_ServExterno and any exception alike, and MSG_Error is not passed back
    ''' to the caller.
    ''' </summary>
    Public Function Actualiza_Recibo_ServExterno(ByVal pConexion As String, _
                                               ByVal pEmp_Id As Integer, _
                                               ByVal pSuc_Id As Integer, _
                                               ByVal pCaja_Id As Integer, _
                                               ByVal pRecibo_Id As Integer) As Boolean

        Dim _Ok As Boolean = False

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                End With

                If x.Actualiza_Recibo_ServExterno() Then
                    _Ok = True
                End If

                x = Nothing
            End If

        Catch ex As Exception
            _Ok = False

        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ok

    End Function

    ''' <summary>
    ''' Same key fields and return rules as Recibo_CxC_ListKey, but reads through
    ''' CxCRecibo_ListKey_Anulacion, with the receipt id as a Long.
    ''' </summary>
    Public Function Recibo_CxC_ListKey_Anulacion(ByVal pConexion As String, _
                                                   ByVal pEmp_Id As Integer, _
                                                   ByVal pSuc_Id As Integer, _
                                                ByVal pCaja_Id As Integer, _
                                                ByVal pRecibo_Id As Long) As System.Data.DataSet

        Dim _Ds As Data.DataSet = Nothing

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCRecibo(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmp_Id
                    .Sucursal = pSuc_Id
                    .Caja_ID = pCaja_Id
                    .Numero = pRecibo_Id
                End With

                If x.CxCRecibo_ListKey_Anulacion() Then
                    _Ds = x.Data
                End If

                x = Nothing
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function


#End Region

#End Region

#Region "Tabla de Agentes"

    ''' <summary>
    ''' Routes by financial interface in the same way as cxc_Recibos_ListFacturas. Alegra reads
    ''' agents with List on the billing connection, and the SAP kinds use List_SAP on the main
    ''' connection. N8, SYSCOM_XML_JE or a failed parameter load leave _Ds as Nothing instead of an
    ''' error DataSet.
    ''' </summary>
    Public Function cxc_Agentes_List(ByVal pConexion As String, _
       ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then
                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCAgente(_Transaccion_FAS.Conexion)
                            If x.List(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCAgente(_Transaccion.Conexion)
                            If x.List_SAP(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                    End Select
                End If

            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Fills Empresa and ID on Col, runs ListKey or ListKey_SAP according to the interface, and
    ''' returns the filled Col. A branch that finds nothing, or does no lookup at all (N8,
    ''' SYSCOM_XML_JE, failed parameter load), returns the default of _Res with no error text.
    ''' </summary>
    Public Function cxc_Agentes_ListKey(ByVal pConexion As String, _
ByVal pEmpresa As Int64, ByVal pID As Int64) As TRegAgente

        Dim _Res As TRegAgente

        Try
            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then
                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCAgente(_Transaccion_FAS.Conexion)
                            With x.Col
                                .Empresa = pEmpresa
                                .ID = pID
                            End With
                            If x.ListKey Then
                                _Res = x.Col
                            End If
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCAgente(_Transaccion.Conexion)
                            With x.Col
                                .Empresa = pEmpresa
                                .ID = pID
                            End With
                            If x.ListKey_SAP Then
                                _Res = x.Col
                            End If
                    End Select
                End If

            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

#End Region

#Region "Tabla de Monedas"

    ''' <summary>
    ''' Lists currencies with the same routing: List on the billing connection for Alegra, List_SAP
    ''' on the main connection for the SAP kinds, and Nothing for N8, SYSCOM_XML_JE or a failed
    ''' parameter load.
    ''' </summary>
    Public Function Monedas_List(ByVal pConexion As String, _
      ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion_FAS.Conexion)
                            If x.List(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion.Conexion)
                            If x.List_SAP(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                    End Select

                End If

            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function


    ''' <summary>
    ''' Returns the exchange rate of pMoneda for pFecha, or -1 when the connection is rejected,
    ''' parameters fail to load, the interface is N8 or SYSCOM_XML_JE, or an exception occurs. Only
    ''' the SAP path uses pEmp_id. Callers must test for -1 before converting: taken as a rate, -1
    ''' would turn 100 units into -100.
    ''' </summary>
    Public Function obtenerTipoCambio(ByVal pConexion As String, ByVal pMoneda As Integer, ByVal pFecha As DateTime, ByVal pEmp_id As Integer) As Double

        Dim _Tc As Double = -1

        Try


            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion_FAS.Conexion)
                            ' The Alegra path builds the currency object on the billing connection
                            ' and passes only the currency and the date.
                            _Tc = x.obtenerTipoCambio(pMoneda, pFecha)
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion.Conexion)
                            _Tc = x.obtenerTipoCambio_SAP(pMoneda, pFecha, pEmp_id)

                    End Select
                End If
            End If


        Catch ex As Exception
            _Tc = -1
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try


        Return _Tc

    End Function

    ''' <summary>
    ''' Returns the base currency id with the same -1 convention and the same routing as
    ''' obtenerTipoCambio; neither path takes an argument.
    ''' </summary>
    Public Function obtenerMonedaBaseID(ByVal pConexion As String) As Integer

        Dim _id As Integer = -1

        Try

            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then

                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion_FAS.Conexion)
                            _id = x.obtenerMonedaBaseID()
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCMoneda(_Transaccion.Conexion)
                            _id = x.obtenerMonedaBaseID_SAP()

                    End Select
                End If

            End If


        Catch ex As Exception
            _id = -1
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try


        Return _id


    End Function

#End Region

#Region "Cuentas por Cobrar de Clientes"

    ''' <summary>
    ''' After a successful Insert this returns the customer Numero read from Col, not an empty
    ''' string, even though the record went in through Col_ClienteCOM. Both success and failure
    ''' therefore return text, and a caller cannot tell them apart by emptiness alone.
    ''' </summary>
    Public Function cxc_Clientes_Insert(ByVal pConexion As String, _
     ByVal pDatos As TRegCliente) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion.Conexion, _Transaccion_FAS)
                x.Col_ClienteCOM = pDatos
                If Not x.Insert() Then
                    _Error = x.MSG_Error
                Else
                    _Error = x.Col.Numero
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Writes the full record through Modify after assigning it to Col_ClienteCOM, over the main
    ''' connection with the billing transaction, and returns "" on success.
    ''' </summary>
    Public Function cxc_Clientes_Update(ByVal pConexion As String, _
   ByVal pDatos As TRegCliente) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion.Conexion, _Transaccion_FAS)
                x.Col_ClienteCOM = pDatos
                If Not x.Modify() Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Parameters come number first, then company, the reverse of the other ListKey functions. The
    ''' result type TRegCxCCliente differs from the TRegCliente that Insert and Update accept.
    ''' Routing follows the interface, and the rules on not found and on no lookup match
    ''' cxc_Agentes_ListKey.
    ''' </summary>
    Public Function cxc_Clientes_ListKey(ByVal pConexion As String, ByVal pNumero As String, _
     ByVal pEmpresa As Int64) As TRegCxCCliente

        Dim _Res As TRegCxCCliente

        Try
            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then
                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion_FAS.Conexion)
                            With x.Col
                                .Numero = pNumero
                                .Empresa = pEmpresa
                            End With
                            If x.ListKey Then
                                _Res = x.Col
                            End If
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion.Conexion)
                            With x.Col
                                .Numero = pNumero
                                .Empresa = pEmpresa
                            End With
                            If x.ListKey_SAP Then
                                _Res = x.Col
                            End If
                    End Select
                End If
            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

    ''' <summary>
    ''' Lists customers through List on the billing connection for Alegra, or List_SAP on the main
    ''' connection for the SAP kinds. Other interfaces and a failed parameter load return Nothing.
    ''' </summary>
    Public Function cxc_Clientes_List(ByVal pConexion As String, _
       ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim _Prms As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)

                If _Prms.Load Then
                    Select Case _Prms.Param.Interfaz_Financiera
                        Case TTipoInterfaz.ASIENTOS_ALEGRA
                            Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion_FAS.Conexion)
                            If x.List(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                        Case TTipoInterfaz.ASIENTOS_CONTA_SISTEMA_N8
                            '' es codigo para la interfaz de Recibo
                        Case TTipoInterfaz.SYSCOM_XML_JE
                        Case TTipoInterfaz.SAP_BUSINESS_ONE, TTipoInterfaz.SAP_SERVICE_LAYER, TTipoInterfaz.SAP_HANA
                            '' Codigo para la logica de SAP
                            Dim x As New CuentasXCobrar.TCXCCliente(_Transaccion.Conexion)
                            If x.List_SAP(pParam) Then
                                _Ds = x.Data
                            Else
                                _Ds = GenereDSError(x.MSG_Error)
                            End If
                    End Select
                End If

            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function


#End Region

#Region "Cuentas por Cobrar de Facturas"

    ''' <summary>
    ''' Inserts an invoice over the billing connection with the billing transaction, while Update,
    ''' Delete, ListKey and List below use the main connection with no transaction. A change to one
    ''' of them has to keep this split in mind.
    ''' </summary>
    Public Function CxC_Facturas_Insert(ByVal pConexion As String, _
      ByVal pDatos As TRegCxCFacturas) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                x.Col = pDatos
                If Not x.Insert() Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function
    ''' <summary>
    ''' Modifies the invoice over the main connection without the billing transaction, after
    ''' assigning the whole TRegCxCFacturas to Col.
    ''' </summary>
    Public Function CxC_Facturas_Update(ByVal pConexion As String, _
 ByVal pDatos As TRegCxCFacturas) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Modify() Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function
    ''' <summary>
    ''' Deletes by Empresa, Tipo and Numero, the only fields set on Col, over the main connection.
    ''' </summary>
    Public Function CxC_Facturas_Delete(ByVal pConexion As String, _
       ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion.Conexion)
                x.Col.Empresa = pEmpresa
                x.Col.Tipo = pTipo
                x.Col.Numero = pNumero

                If Not x.Remove Then
                    _Error = x.MSG_Error
                End If
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Reads one invoice by its three key fields. The result is returned only when ListKey returns
    ''' True; otherwise _Res keeps its default, or is set to Nothing after an exception.
    ''' </summary>
    Public Function CxC_Facturas_ListKey(ByVal pConexion As String, _
ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As TRegCxCFacturas


        Dim _Res As TRegCxCFacturas

        Try
            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmpresa
                    .Tipo = pTipo
                    .Numero = pNumero
                End With
                If x.ListKey Then
                    _Res = x.Col
                End If
            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

    ''' <summary>
    ''' Copies the filter's Empresa, TipoDoc and Id_String onto Col before List, as cxc_Recibos_List
    ''' does, but reads over the main connection.
    ''' </summary>
    Public Function CxC_Facturas_List(ByVal pConexion As String, _
        ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion.Conexion)
                x.Col.Empresa = pParam.Empresa
                x.Col.Tipo = pParam.TipoDoc
                x.Col.Numero = pParam.Id_String
                If x.List(pParam) Then
                    _Ds = x.Data
                Else
                    _Ds = GenereDSError(x.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' x.Data is set to pDataCuentas before the call, so Insertar_Factura_CxC receives the account
    ''' rows through the same Data property that list functions use for their output, while the
    ''' invoice itself travels in Col.
    ''' </summary>
    Public Function CxC_Insertar_Factura(ByVal pConexion As String, _
      ByVal pDatos As TRegCxCFacturas, ByVal pDataCuentas As DataSet) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                x.Col = pDatos
                x.Data = pDataCuentas

                If Not x.Insertar_Factura_CxC Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

#End Region

#Region "Cuentas por Cobrar de Notas"

    ''' <summary>
    ''' Unlike CxC_Facturas_Insert, the note insert runs on the main connection without the billing
    ''' transaction.
    ''' </summary>
    Public Function CxC_Notas_Insert(ByVal pConexion As String, _
    ByVal pDatos As TRegCxCNotas) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Insert() Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function
    ''' <summary>
    ''' Assigns the whole TRegCxCNotas to Col and writes it through Modify on the main connection;
    ''' returns "" on success.
    ''' </summary>
    Public Function CxC_Notas_Update(ByVal pConexion As String, _
 ByVal pDatos As TRegCxCNotas) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion.Conexion)
                x.Col = pDatos
                If Not x.Modify() Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function
    ''' <summary>
    ''' Only Empresa, Tipo and Numero are set before Remove, so those three values alone select the
    ''' note to delete.
    ''' </summary>
    Public Function CxC_Notas_Delete(ByVal pConexion As String, _
       ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion.Conexion)
                x.Col.Empresa = pEmpresa
                x.Col.Tipo = pTipo
                x.Col.Numero = pNumero

                If Not x.Remove Then
                    _Error = x.MSG_Error
                End If
            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

    ''' <summary>
    ''' Returns the Col filled by ListKey only when the lookup succeeds; otherwise _Res keeps its
    ''' default, or is set to Nothing after an exception.
    ''' </summary>
    Public Function CxC_Notas_ListKey(ByVal pConexion As String, _
ByVal pEmpresa As Int64, ByVal pTipo As Int64, ByVal pNumero As String) As TRegCxCNotas


        Dim _Res As TRegCxCNotas

        Try
            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion.Conexion)
                With x.Col
                    .Empresa = pEmpresa
                    .Tipo = pTipo
                    .Numero = pNumero
                End With
                If x.ListKey Then
                    _Res = x.Col
                End If
            End If
        Catch ex As Exception
            _Res = Nothing
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Res

    End Function

    ''' <summary>
    ''' Copies the filter key onto Col and lists notes over the main connection, returning an error
    ''' DataSet on any failure.
    ''' </summary>
    Public Function CxC_Notas_List(ByVal pConexion As String, _
        ByVal pParam As WELVAVEX.AccesoTablas.ParamFilter) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion.Conexion)
                x.Col.Empresa = pParam.Empresa
                x.Col.Tipo = pParam.TipoDoc
                x.Col.Numero = pParam.Id_String
                If x.List(pParam) Then
                    _Ds = x.Data
                Else
                    _Ds = GenereDSError(x.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

    ''' <summary>
    ''' Uses the billing connection with the billing transaction, as CxC_Insertar_Factura does. The
    ''' account rows go in through x.Data and the note in Col, and pFactura_Origen is passed as the
    ''' call's only argument.
    ''' </summary>
    Public Function CxC_Insertar_Notas(ByVal pConexion As String, _
        ByVal pDatos As TRegCxCNotas, ByVal pDataCuentas As DataSet, ByVal pFactura_Origen As String) As String

        Dim _Error As String = ""

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCNotas(_Transaccion_FAS.Conexion, _Transaccion_FAS)
                x.Col = pDatos
                x.Data = pDataCuentas

                If Not x.Insertar_Notas_CxC(pFactura_Origen) Then
                    _Error = x.MSG_Error
                End If

            Else
                _Error = "Conexion invalid!"
            End If

        Catch ex As Exception
            _Error = ex.Message
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Error

    End Function

#End Region

#Region "Cuentas por Cobrar de Parametros de Visualizacion de Facturas"

    ''' <summary>
    ''' Reads the display colour settings for one company through the invoice object on the billing
    ''' connection, returning them in x.Data or as an error DataSet.
    ''' </summary>
    Public Function CxC_Parametros_Pantalla_ListColores(ByVal pConexion As String, _
            ByVal pEmpresa As Integer) As System.Data.DataSet

        Dim _Ds As Data.DataSet

        Try

            If ValidarConexion(pConexion) Then

                Dim x As New CuentasXCobrar.TCXCFacturas(_Transaccion_FAS.Conexion)
                If x.Obtener_Pantalla_Colores(pEmpresa) Then
                    _Ds = x.Data
                Else
                    _Ds = GenereDSError(x.MSG_Error)
                End If
            Else
                _Ds = GenereDSError("Conexion invalid!")
            End If

        Catch ex As Exception
            _Ds = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
            _Transaccion_FAS.Conexion.Close()
        End Try

        Return _Ds

    End Function

#End Region

End Class
