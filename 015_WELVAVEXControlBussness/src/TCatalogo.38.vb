' Exposes catalog and accounting-entry operations of TCatalogo as thin wrappers over data classes
' from the Catalogos and ASIENTOSLDCOM namespaces. Each method that takes pConexion first calls
' ValidarConexion. It then builds a new data object on the shared _Transaccion.Conexion, loads
' keys or data into the object's Col or Data property, runs one operation and turns the outcome
' into a return value. Writes return an empty string on success, or for some inserts an "ID:"
' text, and an error message on failure. Lookups return the filled record or Nothing, and lists
' return a DataSet or a typed list. Every method closes _Transaccion.Conexion in its Finally
' block, so each call is one self-contained use of the connection.
Imports System.Data
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Imports WELVAVEX.Catalogos
Imports WELVAVEX.ASIENTOSLDCOM


Partial Public Class TCatalogo
    Inherits TControlBusiness

#Region "TImpuesto_Cuenta_Conta"
    ''' <summary>
    ''' Looks up one tax-account row by the four-part key of company, chain, tax and type, and
    ''' returns the filled record or Nothing.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_id As Integer, ByVal pImpuesto_id As Integer, ByVal pTipo As Integer) As TRegImpuesto_Cuenta_Conta
        Dim _P1 As TRegImpuesto_Cuenta_Conta = Nothing

        Try
            If ValidarConexion(pConexion) Then
                ' A new data object is created on every call, so no state carries over between
                ' calls except the connection held by _Transaccion.
                Dim _U1 As New WELVAVEX.Catalogos.TImpuesto_Cuenta_Conta(_Transaccion.Conexion)

                ' ListKey takes no arguments, so the key must be loaded into Col before it runs;
                ' any key field left unset keeps whatever default the record has.
                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Cadena_id = pCadena_id
                _U1.Col.Impuesto_id = pImpuesto_id
                _U1.Col.Tipo = pTipo

                If _U1.ListKey Then
                    ' The result is the same Col object that ListKey filled, not a separate copy
                    ' made here.
                    _P1 = _U1.Col

                End If
            End If
        Catch ex As System.Exception
            ' Nothing is returned for a missing row, an invalid connection and an exception alike,
            ' so callers cannot tell these cases apart from the result.
            _P1 = Nothing
        Finally
            ' The Finally block runs on every path, including a failed validation and a caught
            ' exception, so the connection is closed after each call.
            _Transaccion.Conexion.Close()

        End Try

        Return _P1
    End Function

    ''' <summary>
    ''' Failures are returned as a DataSet built by GenereDSError rather than as Nothing or an
    ''' exception, so callers must check the returned set to tell data from an error.
    ''' </summary>
    Public Function Cadena_Impuesto_Cuenta_Conta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS_Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TImpuesto_Cuenta_Conta(_Transaccion.Conexion)

                If _U1.List(pParam) Then
                    DS_Resultado = _U1.Data
                Else
                    DS_Resultado = GenereDSError(_U1.MSG_Error)
                End If
            Else
                ' An invalid connection is reported with this fixed text, wrapped the same way as
                ' data-layer errors.
                DS_Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DS_Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DS_Resultado
    End Function
#End Region
#Region "TTarjeta_Cuenta_Conta"
    ''' <summary>
    ''' Inserts card-account rows from a whole DataSet assigned to Data, unlike the update below,
    ''' which takes a single record.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TTarjeta_Cuenta_Conta(_Transaccion.Conexion)

                _U1.Data = pDatos
                If Not _U1.Insert Then
                    ' An empty result means success; any other text is the error that the data
                    ' object reported through MSG_Error.
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Updates one card-account record by assigning it to Col and calling Modify; the record itself
    ''' must carry the key that identifies the row.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_Update(ByVal pConexion As String, ByVal pDatos As TRegTarjeta_Cuenta_Conta) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TTarjeta_Cuenta_Conta(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Modify Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Deletes by the three-part key of company, chain and card, loaded into Col before Remove runs
    ''' because Remove takes no arguments.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_id As Integer, ByVal pTarjeta_id As Integer) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TTarjeta_Cuenta_Conta(_Transaccion.Conexion)

                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Cadena_id = pCadena_id
                _U1.Col.Tarjeta_id = pTarjeta_id
                If Not _U1.Remove Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Returns the card-account record for the given key, or Nothing when it is missing, the
    ''' connection is invalid or an exception occurs.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_id As Integer, ByVal pTarjeta_id As Integer) As TRegTarjeta_Cuenta_Conta
        Dim _P1 As TRegTarjeta_Cuenta_Conta = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TTarjeta_Cuenta_Conta(_Transaccion.Conexion)

                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Cadena_id = pCadena_id
                _U1.Col.Tarjeta_id = pTarjeta_id

                If _U1.ListKey Then
                    _P1 = _U1.Col

                End If
            End If
        Catch ex As System.Exception
            _P1 = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _P1
    End Function
    ''' <summary>
    ''' Lists card-account rows filtered by pParam and returns either the data or an error DataSet.
    ''' </summary>
    Public Function Cadena_Tarjeta_Cuenta_Conta_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS_Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TTarjeta_Cuenta_Conta(_Transaccion.Conexion)

                If _U1.List(pParam) Then
                    DS_Resultado = _U1.Data
                Else
                    DS_Resultado = GenereDSError(_U1.MSG_Error)
                End If
            Else
                DS_Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DS_Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DS_Resultado
    End Function
#End Region
#Region "TAsiento_Definicion"
    ''' <summary>
    ''' Inserts entry-definition rows from a DataSet and returns an empty string on success.
    ''' </summary>
    Public Function Asiento_Definicion_Insert(ByVal pConexion As String, ByVal pDatos As DataSet) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New TAsiento_Definicion(_Transaccion.Conexion)

                _U1.Data = pDatos
                If Not _U1.Insert Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Despite the per-branch name, this runs the generic List with pParam, so any branch filtering
    ''' must come from pParam.
    ''' </summary>
    Public Function Asiento_Definicion_Lista_x_Sucursal(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS_Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New TAsiento_Definicion(_Transaccion.Conexion)


                If _U1.List(pParam) Then
                    DS_Resultado = _U1.Data
                Else
                    DS_Resultado = GenereDSError(_U1.MSG_Error)
                End If
            Else
                DS_Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DS_Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DS_Resultado
    End Function
    ''' <summary>
    ''' Has no pConexion and skips ValidarConexion, so it works on _Transaccion.Conexion as it
    ''' stands, and the Finally still closes that connection.
    ''' </summary>
    Public Function Asiento_Obtener_Cuenta_Recibos(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String
        Dim _Result As String = ""
        Try

            Dim _U1 As New TAsiento_Definicion(_Transaccion.Conexion)


            If Not _U1.Obtener_Cuenta_Recibos(pEmp_Id, pSuc_Id) Then
                _Result = _U1.MSG_Error
            Else
                ' On success the account text is read from MSG_Error and prefixed: if MSG_Error
                ' holds "A", the result is "Cuenta:A". On failure the bare message is returned, so
                ' callers tell the cases apart by that prefix.
                _Result = "Cuenta:" & _U1.MSG_Error

            End If

        Catch ex As Exception
            _Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Same pattern as the receipts lookup above, returning "Cuenta:" plus the MSG_Error text on
    ''' success and the bare error text on failure, again without validating a connection.
    ''' </summary>
    Public Function Asiento_Obtener_Cuenta_Notas_Pronto_Pago(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer) As String
        Dim _Result As String = ""
        Try

            Dim _U1 As New TAsiento_Definicion(_Transaccion.Conexion)


            If Not _U1.Obtener_Cuenta_Notas_Pronto_Pago(pEmp_Id, pSuc_Id) Then
                _Result = _U1.MSG_Error
            Else
                _Result = "Cuenta:" & _U1.MSG_Error

            End If

        Catch ex As Exception
            _Result = ex.Message
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Result
    End Function

    ''' <summary>
    ''' Passes the result of the data-layer check straight through, and any exception becomes False,
    ''' so False also covers failures; no connection validation is done here.
    ''' </summary>
    Public Function Asiento_Verifica_Cuenta_Tarjeta(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pTarjeta As Integer, ByVal pAutorizador As Integer) As Boolean
        Dim _Result As Boolean = False
        Try

            Dim _U1 As New TAsiento_Definicion(_Transaccion.Conexion)

            _Result = _U1.Asiento_Verifica_Cuenta_Tarjeta(pEmp_Id, pSuc_Id, pTarjeta, pAutorizador)


        Catch ex As Exception
            _Result = False
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return _Result
    End Function

#End Region
#Region "TAsiento"
    ''' <summary>
    ''' Looks up an entry header by a five-part key in which the entry type is a string and the
    ''' entry id is a Long.
    ''' </summary>
    Public Function Asiento_Encabezado_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pCadena_id As Integer, ByVal pSuc_id As Integer, ByVal pAsiento_Tipo As String, ByVal pAsiento_Id As Long) As TRegAsiento
        Dim _P1 As TRegAsiento = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Cadena_id = pCadena_id
                _U1.Col.Suc_id = pSuc_id
                _U1.Col.Tipo = pAsiento_Tipo
                _U1.Col.Asiento_Id = pAsiento_Id
                If _U1.ListKey Then
                    _P1 = _U1.Col

                End If
            End If
        Catch ex As System.Exception
            _P1 = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _P1
    End Function
    ''' <summary>
    ''' Lists entry headers matching pParam and returns the data or an error DataSet.
    ''' </summary>
    Public Function Asiento_Encabezado_List(ByVal pConexion As String, ByVal pParam As ParamFilter) As DataSet
        Dim DS_Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                If _U1.List(pParam) Then
                    DS_Resultado = _U1.Data
                Else
                    DS_Resultado = GenereDSError(_U1.MSG_Error)
                End If
            Else
                DS_Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DS_Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DS_Resultado
    End Function
    ''' <summary>
    ''' The input DataSet is handed to the data layer, and the result is read back from Data, not
    ''' from the argument.
    ''' </summary>
    Public Function Devuelve_Asientos_Exportar(ByVal pConexion As String, ByVal pDatos As DataSet) As DataSet
        Dim DS_Resultado As DataSet = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                If _U1.Devuelve_Asientos_Exportar(pDatos) Then
                    DS_Resultado = _U1.Data
                Else
                    DS_Resultado = GenereDSError(_U1.MSG_Error)
                End If
            Else
                DS_Resultado = GenereDSError("Conexion invalid!")
            End If
        Catch ex As Exception
            DS_Resultado = GenereDSError(ex.Message)
        Finally
            _Transaccion.Conexion.Close()
        End Try

        Return DS_Resultado
    End Function

    ''' <summary>
    ''' Generates entries for the given branches and entry types, returning an empty string on
    ''' success or the error text.
    ''' </summary>
    Public Function Asiento_Generar(ByVal pConexion As String, ByVal pEmp_Id As Integer, ByVal pSucursales As String, ByVal pTipos_Asiento As String, ByVal pUsuario_Crea As Integer) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                ' Company and creating user travel through Col because Generar_Asiento receives
                ' only the branch and type strings; they must be set before the call.
                _U1.Col.Emp_id = pEmp_Id
                _U1.Col.Usuario_Crea = pUsuario_Crea
                If Not _U1.Generar_Asiento(pSucursales, pTipos_Asiento) Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Sends the entries described by pAsientos_Info, with pConsolidado passed unchanged to the
    ''' data layer, and returns an empty string on success.
    ''' </summary>
    Public Function Asiento_Enviar(ByVal pConexion As String, ByVal pAsientos_Info As String, ByVal pConsolidado As Boolean) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                If Not _U1.Enviar_Asiento(pAsientos_Info, pConsolidado) Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Changes accounts on entries selected by Param, passing name, account and entry type to
    ''' Modificar_Cuentas; an empty result means success.
    ''' </summary>
    Public Function Asiento_Modificar(ByVal pConexion As String, ByVal pNombre As String, ByVal pCuenta As String, ByVal pTipoAsiento As String, ByVal Param As ParamFilter) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                If Not _U1.Modificar_Cuentas(pNombre, pCuenta, pTipoAsiento, Param) Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Same shape as Asiento_Modificar but calls Modificar_CentroCosto with a cost-center value
    ''' instead of an account.
    ''' </summary>
    Public Function Asiento_ModificarCC(ByVal pConexion As String, ByVal pNombre As String, ByVal pCentro As String, ByVal pTipoAsiento As String, ByVal Param As ParamFilter) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)

                If Not _U1.Modificar_CentroCosto(pNombre, pCentro, pTipoAsiento, Param) Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' False is also returned when the connection does not validate. An exception returns True,
    ''' so the entry is treated as incomplete. False therefore does not prove that the entry has
    ''' no empty accounts.
    ''' </summary>
    Public Function Asiento_Tiene_Cuentas_Vacias(ByVal pConexion As String, ByVal pAsiento As TRegAsiento) As Boolean
        Dim _Return As Boolean = False

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.ASIENTOSLDCOM.TAsiento(_Transaccion.Conexion)
                ' The caller's record is placed in Col because Asiento_Tiene_Cuentas_Vacias takes
                ' no arguments and works on that record.
                _U1.Col = pAsiento

                _Return = _U1.Asiento_Tiene_Cuentas_Vacias()

            End If
        Catch ex As System.Exception
            _Return = True
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
#End Region
#Region "TFacturaTipo"
    ''' <summary>
    ''' On success returns "ID:" followed by the id found in Col after Insert; otherwise returns the
    ''' error text.
    ''' </summary>
    Public Function Factura_Tipo_Insert(ByVal pConexion As String, ByVal pDatos As TRegFacturaTipo) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TFacturaTipo(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Insert Then
                    _Return = _U1.MSG_Error
                Else
                    ' The id is read from Col after Insert, so a Factura_Tipo_id of 7 there yields
                    ' "ID:7"; callers detect success by the "ID:" prefix.
                    _Return = "ID:" & _U1.Col.Factura_Tipo_id
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Updates an invoice-type record taken whole from pDatos and returns an empty string on
    ''' success.
    ''' </summary>
    Public Function Factura_Tipo_Update(ByVal pConexion As String, ByVal pDatos As TRegFacturaTipo) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TFacturaTipo(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Modify Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Deletes by company and invoice-type id, loaded into Col before Remove runs.
    ''' </summary>
    Public Function Factura_Tipo_Delete(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pFactura_Tipo_id As Integer) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TFacturaTipo(_Transaccion.Conexion)

                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Factura_Tipo_id = pFactura_Tipo_id
                If Not _U1.Remove Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function

    ''' <summary>
    ''' Returns the invoice-type record for the company and id, or Nothing when not found, on an
    ''' invalid connection or on an exception.
    ''' </summary>
    Public Function Factura_Tipo_ListKey(ByVal pConexion As String, ByVal pEmp_id As Integer, ByVal pFactura_Tipo_id As Integer) As TRegFacturaTipo
        Dim _P1 As TRegFacturaTipo = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TFacturaTipo(_Transaccion.Conexion)

                _U1.Col.Emp_id = pEmp_id
                _U1.Col.Factura_Tipo_id = pFactura_Tipo_id
                If _U1.ListKey Then
                    _P1 = _U1.Col

                End If
            End If
        Catch ex As System.Exception
            _P1 = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _P1
    End Function
    ''' <summary>
    ''' Returns the typed list from Lista; Nothing means an invalid connection or an exception, and
    ''' no error text is exposed.
    ''' </summary>
    Public Function Factura_Tipo_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegFacturaTipo)
        Dim _Return As List(Of TRegFacturaTipo) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TFacturaTipo(_Transaccion.Conexion)

                ' Lista's return value is passed through as is, and MSG_Error is never read on
                ' this path.
                _Return = _U1.Lista(pParam)
            End If
        Catch ex As System.Exception
            _Return = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
#End Region
#Region "TDENOMINACION"

    ''' <summary>
    ''' Inserts a denomination from a record and returns "ID:" plus the id from Col on success, or
    ''' the error text.
    ''' </summary>
    Public Function Denominacion_Insert(ByVal pConexion As String, ByVal pDatos As TRegDenominacion) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TDenominacion(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Insert Then
                    _Return = _U1.MSG_Error
                Else
                    ' As with invoice types, the id is read from Col after Insert, so success is
                    ' recognized by the "ID:" prefix.
                    _Return = "ID:" & _U1.Col.Denominacion_Id
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    Public Function Denominacion_Update(ByVal pConexion As String, ByVal pDatos As TRegDenominacion) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TDenominacion(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Modify Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Denominations are deleted by their id alone, with no company key, unlike the other catalogs
    ''' in this file.
    ''' </summary>
    Public Function Denominacion_Delete(ByVal pConexion As String, ByVal pDenominacion_Id As Integer) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TDenominacion(_Transaccion.Conexion)

                _U1.Col.Denominacion_Id = pDenominacion_Id
                If Not _U1.Remove Then
                    _Return = _U1.MSG_Error
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
    ''' <summary>
    ''' Returns the denomination with the given id, or Nothing for a missing row, an invalid
    ''' connection or an exception.
    ''' </summary>
    Public Function Denominacion_ListKey(ByVal pConexion As String, ByVal pDenominacion_Id As Integer) As TRegDenominacion
        Dim _P1 As TRegDenominacion = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TDenominacion(_Transaccion.Conexion)

                _U1.Col.Denominacion_Id = pDenominacion_Id
                If _U1.ListKey Then
                    _P1 = _U1.Col

                End If
            End If
        Catch ex As System.Exception
            _P1 = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _P1
    End Function
    ''' <summary>
    ''' Returns the filtered denomination list, or Nothing on an invalid connection or an exception.
    ''' </summary>
    Public Function Denominacion_Lista(ByVal pConexion As String, ByVal pParam As ParamFilter) As List(Of TRegDenominacion)
        Dim _Return As List(Of TRegDenominacion) = Nothing

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TDenominacion(_Transaccion.Conexion)

                _Return = _U1.Lista(pParam)
            End If
        Catch ex As System.Exception
            _Return = Nothing
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function
#End Region

#Region "TProvDefDescuento"
    ''' <summary>
    ''' Inserts a supplier discount definition and returns "ID:" plus DefDesc_Id from Col on
    ''' success, or the error text.
    ''' </summary>
    Public Function Prov_Def_Descuentos_Insert(ByVal pConexion As String, ByVal pDatos As TRegProvDefDescuento) As String
        Dim _Return As String = ""

        Try
            If ValidarConexion(pConexion) Then
                Dim _U1 As New WELVAVEX.Catalogos.TProvDefDescuento(_Transaccion.Conexion)

                _U1.Col = pDatos
                If Not _U1.Insert Then
                    _Return = _U1.MSG_Error
                Else
                    ' DefDesc_Id is read after Insert, following the same "ID:" success convention
                    ' as the other record-based inserts.
                    _Return = "ID:" & _U1.Col.DefDesc_Id
                End If
            Else
                _Return = "Conexion invalid!"
            End If
        Catch ex As System.Exception
            _Return = ex.Message
        Finally
            _Transaccion.Conexion.Close()

        End Try

        Return _Return
    End Function

#End Region

End Class
