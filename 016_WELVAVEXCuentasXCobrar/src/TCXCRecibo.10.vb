' Records a customer receipt's accounting detail and its header rows. Insertar_Cuenta walks the
' payment rows in _Cols.Pago and writes numbered ledger lines to cxc_DetalleReciboCuentas through
' InsertaCuentaContable on the _Transaccion_FAS connection. A card payment becomes three lines:
' net amount, commission and retention. Their amounts come from the Autorizador_X_Tarjeta
' percentages, and their accounts are resolved by ObtenerCuentaTarjetas.
' Insertar_Recibo_Forma_Pago and InsertReciboLDCOM write the payment-form row and the CXC_Recibo
' header, and the header insert chains into the payment and document inserts. Every method signals
' failure by returning False or 0 and leaves the reason in the shared _MsgError field.
Option Strict Off
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports System.Data.SqlClient
Imports System.Data
Imports WELVAVEX.MENSAJES
Imports Welvavex.Parametros
Partial Public Class TCXCRecibo
    Inherits TManagerTable

#Region " Atributos "

#End Region

#Region " Constructores "

#End Region

#Region " Propiedades "

#End Region

#Region " Métodos Principales "
    ''' <summary>
    ''' Returns True only if every payment row was posted. Any exception, including the ones thrown
    ''' below for a failed account lookup or a missing rate, is caught here, logged and copied to
    ''' _MsgError. Option Strict Off lets the String pCuenta pass to InsertaCuentaContable's Integer
    ''' parameter.
    ''' </summary>
    Private Function Insertar_Cuenta(ByVal pCuenta As String, ByVal pDescripcion As String) As Boolean
        Try
            Dim iLinea As Integer = 1
            Dim Error_Act As Boolean

            For Each Dr As DataRow In _Cols.Pago.Tables(0).Rows
                ' Only Tipo_Id 2 takes the card branch. Every other value is posted as a single
                ' line against pCuenta.
                Dim Forma As Integer = Dr.Item("Tipo_Id")
                ' Pago por EFECTIVO, CHEQUE, DEPOSITO, RETENCIONES,etc...
                'Pago con TARJETAS
                If Forma = 2 Then
                    Dim Tarjeta As Integer = Dr.Item("Tarjeta_id")
                    Dim Autorizador As Integer = Dr.Item("Autorizador_id")
                    Dim Query As New TQuery(_Transaccion.Conexion)
                    ' Each amount is computed in SQL from the row's Total and the rate
                    ' percentages. For example, Total 1000 with commission 3 and retention 2 gives
                    ' Comision 30 and Retencion 20.
                    Query.Selected(New TExpOperation(New TExpOperation(New TValue(Dr.Item("Total")), OperacionExp.Mult, New TField("T", "AxT_Comision ")), OperacionExp.Div, New TValue(100.0), "Comision"))
                    Query.Selected(New TExpOperation(New TExpOperation(New TValue(Dr.Item("Total")), OperacionExp.Mult, New TField("T", "AxT_Retension ")), OperacionExp.Div, New TValue(100.0), "Retencion"))
                    ' Monto = Total − (commission + retention), so the three card lines add back
                    ' to Total: 950 + 30 + 20 = 1000 in the example above.
                    Query.Selected(New TExpOperation(New TValue(Dr.Item("Total")), OperacionExp.Resta, New TExpOperation(New TExpOperation(New TExpOperation(New TValue(Dr.Item("Total")), OperacionExp.Mult, New TField("T", "AxT_Comision ")), OperacionExp.Div, New TValue(100.0)), OperacionExp.Suma, New TExpOperation(New TExpOperation(New TValue(Dr.Item("Total")), OperacionExp.Mult, New TField("T", "AxT_Retension ")), OperacionExp.Div, New TValue(100.0))), "Monto"))
                    Query.From(New TFrom("Autorizador_X_Tarjeta", "T"))
                    ' Rates are matched by company, card and authorizer, and only the first
                    ' returned row is used.
                    Query.Where(New TField("T", "Emp_Id"), New TValue(_Cols.Emp_Id))
                    Query.Where(New TField("T", "Tarjeta_Id"), New TValue(Tarjeta))
                    Query.Where(New TField("T", "Autorizador_id"), New TValue(Autorizador))
                    If Query.Open() Then
                        If Query.RowCount > 0 Then
                            ' A result of 0 means the lookup failed and ObtenerCuentaTarjetas has
                            ' already set _MsgError. Throwing it sends the message to the Catch,
                            ' which logs it.
                            Dim Cuenta_Id As Integer = ObtenerCuentaTarjetas(_Cols.Emp_Id, _Cols.Sucursal, Tipo_Cuenta_Tarjeta.Tarjeta, Tarjeta, Autorizador)
                            If Cuenta_Id = 0 Then Throw New Exception(_MsgError)
                            Error_Act = Not InsertaCuentaContable(iLinea, Cuenta_Id, Query.Data.Rows(0).Item("Monto"), pDescripcion)
                            If Error_Act Then Return False
                            iLinea += 1
                            Cuenta_Id = ObtenerCuentaTarjetas(_Cols.Emp_Id, _Cols.Sucursal, Tipo_Cuenta_Tarjeta.Gasto, Tarjeta, Autorizador)
                            If Cuenta_Id = 0 Then Throw New Exception(_MsgError)
                            Error_Act = Not InsertaCuentaContable(iLinea, Cuenta_Id, Query.Data.Rows(0).Item("Comision"), pDescripcion)
                            If Error_Act Then Return False
                            iLinea += 1
                            Cuenta_Id = ObtenerCuentaTarjetas(_Cols.Emp_Id, _Cols.Sucursal, Tipo_Cuenta_Tarjeta.Retencion, Tarjeta, Autorizador)
                            If Cuenta_Id = 0 Then Throw New Exception(_MsgError)
                            Error_Act = Not InsertaCuentaContable(iLinea, Cuenta_Id, Query.Data.Rows(0).Item("Retencion"), pDescripcion)
                            If Error_Act Then Return False
                        Else
                            ' Raised when no rate row exists for this company, card and authorizer
                            ' pair.
                            Throw New Exception("Problemas al obtener el monto de comisión y retención para el autorizador")
                        End If
                    Else
                        Throw New Exception(Query.MSG_Error)
                    End If
                Else
                    ' A non-card payment posts its full Total to the account passed in by the
                    ' caller.
                    Error_Act = Not InsertaCuentaContable(iLinea, pCuenta, Dr.Item("Total"), pDescripcion)
                    If Error_Act Then Return False
                End If
                iLinea += 1
            Next

            Return True

        Catch ex As Exception
            ' Logs under this method's name before the message is exposed through _MsgError.
            Metodos.Save_Msg(Me, ex.Message, "Insertar_Cuenta")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the catalog ID of the card account, or 0 on any failure instead of throwing.
    ''' _MsgError holds the reason.
    ''' </summary>
    Private Function ObtenerCuentaTarjetas(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCual As Tipo_Cuenta_Tarjeta, ByVal pTarjeta As Integer, ByVal pAutorizador As Integer) As Integer
        Try
            Dim ConID As String
            Dim Cuenta As String = ""

            ' Builds the definition key from a prefix plus authorizer and card. For example,
            ' authorizer 5, card 3 and Gasto give 'GAST_TARJ_5_3', with the single quotes included
            ' in the string handed to the En filter.
            Select Case pCual
                Case Tipo_Cuenta_Tarjeta.Tarjeta
                    Cuenta = "'TARJ_" + pAutorizador.ToString + "_" + pTarjeta.ToString + "'"
                Case Tipo_Cuenta_Tarjeta.Gasto
                    Cuenta = "'GAST_TARJ_" + pAutorizador.ToString + "_" + pTarjeta.ToString + "'"
                Case Tipo_Cuenta_Tarjeta.Retencion
                    Cuenta = "'RET_TARJ_" + pAutorizador.ToString + "_" + pTarjeta.ToString + "'"
            End Select

            ' Resolution takes two steps. Con_Asiento_Definicion on the main connection maps the
            ' key to an accounting code for the current Emp_Id, Sucursal and the GENERAL entry
            ' type. That code is then looked up in Catalogo on the FAS connection to get the
            ' numeric ID.
            Dim Query As New TQuery(_Transaccion.Conexion)
            Query.Selected(New TField("Asiento_Cuenta_Conta"))
            Query.From(New TFrom("Con_Asiento_Definicion"))
            Query.Where(New TField("Emp_Id"), New TValue(_Cols.Emp_Id))
            Query.Where(New TField("Suc_Id"), New TValue(_Cols.Sucursal))
            Query.Where(New TField("Asiento_Tipo"), New TValue("GENERAL"))
            Query.Where(New TField("Asiento_Cuenta_Id"), OperadoresFiltros.En, New TValue(Cuenta))

            If Query.Open() Then
                If Query.RowCount > 0 Then
                    ' Only the first matching definition is used.
                    ConID = Query.Data.Rows(0).Item("Asiento_Cuenta_Conta")

                    Dim Query_FAS As New TQuery(_Transaccion_FAS.Conexion)
                    Query_FAS.Selected(New TField("ID"))
                    Query_FAS.From(New TFrom("Catalogo"))
                    Query_FAS.Where(New TField("Empresa"), New TValue(_Cols.Empresa))
                    Query_FAS.Where(New TField("Cuenta"), New TValue(ConID))

                    If Query_FAS.Open() Then
                        If Query_FAS.RowCount > 0 Then
                            ' Option Strict Off converts the catalog ID to the Integer return
                            ' type.
                            Return Query_FAS.Data.Rows(0).Item("ID")
                        Else
                            _MsgError = "La cuenta no existe"
                            Return 0
                        End If
                    Else
                        _MsgError = Query_FAS.MSG_Error
                        Return 0
                    End If
                Else
                    _MsgError = "La cuenta no ha sido definida"
                    Return 0
                End If
            Else
                _MsgError = Query.MSG_Error
                Return 0
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes one debit line (Credito 0) keyed by Empresa, receipt type, receipt number and pLinea.
    ''' pLinea must be unique within the receipt, which Insertar_Cuenta ensures by incrementing it.
    ''' This method has no Try, so exceptions reach the caller. Insert failures are logged under the
    ''' name "Insertar_Cuenta".
    ''' </summary>
    Public Function InsertaCuentaContable(ByVal pLinea As Integer, ByVal pCuenta As Integer, ByVal pTotal As Double, ByVal pDescripcion As String) As Boolean
        Dim oActualizar As New TInsert(_Transaccion_FAS.Conexion)

        oActualizar.Table = "cxc_DetalleReciboCuentas"
        oActualizar.Into("Empresa", New TValue(_Cols.Empresa))
        oActualizar.Into("TipoDocumento", New TValue(_Cols.Tipo))
        oActualizar.Into("NumDocumento", New TValue(_Cols.Numero))
        oActualizar.Into("NumLinea", New TValue(pLinea))
        oActualizar.Into("CuentaConta", New TValue(pCuenta))
        oActualizar.Into("Monto", New TValue(pTotal))
        oActualizar.Into("Credito", New TValue(0))
        oActualizar.Into("Descripcion", New TValue(pDescripcion))
        oActualizar.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

        If oActualizar.Execute() Then
            Return True
        Else
            Metodos.Save_Msg(Me, oActualizar.MSG_Error, "Insertar_Cuenta")
            _MsgError = oActualizar.MSG_Error
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes the receipt's single payment-form row. Only the accounting flag is set, and the whole
    ''' _Cols.Monto goes to Conta. The cash, cheque and payables indicators and amounts are all 0.
    ''' </summary>
    Private Function Insertar_Recibo_Forma_Pago() As Boolean
        Try
            Dim oActualizar As New TInsert(_Transaccion_FAS.Conexion)

            oActualizar.Table = "cxc_ReciboFormaPago"
            oActualizar.Into("Empresa", New TValue(_Cols.Empresa))
            oActualizar.Into("Tipo", New TValue(_Cols.Tipo))
            oActualizar.Into("Recibo", New TValue(_Cols.Numero))
            oActualizar.Into("indEfectivo", New TValue(0))
            oActualizar.Into("indCheque", New TValue(0))
            oActualizar.Into("indConta", New TValue(1))
            oActualizar.Into("indCxp", New TValue(0))
            oActualizar.Into("Efectivo", New TValue(0))
            oActualizar.Into("Cheque", New TValue(0))
            oActualizar.Into("Conta", New TValue(_Cols.Monto))
            oActualizar.Into("Cxp", New TValue(0))
            oActualizar.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            If oActualizar.Execute() Then
                Return True
            Else
                ' Logs under "Insertar_Cuenta", the same tag the other insert paths use.
                Metodos.Save_Msg(Me, oActualizar.MSG_Error, "Insertar_Cuenta")
                _MsgError = oActualizar.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, "Insertar_Cuenta")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the receipt header on the main _Transaccion connection, then runs the payment and
    ''' document inserts in that order. It stops at the first step that fails. pParamGen is used
    ''' only by the document step.
    ''' </summary>
    Private Function InsertReciboLDCOM(ByVal pParamGen As TParametrosGeneral) As Boolean

        Try
            Dim oActualizar As New TInsert(_Transaccion.Conexion)

            oActualizar.Table = "CXC_Recibo"
            oActualizar.Into("Emp_id", New TValue(_Cols.Emp_Id))
            oActualizar.Into("Suc_id", New TValue(_Cols.Sucursal))
            oActualizar.Into("Caja_id", New TValue(_Cols.Caja_ID))
            oActualizar.Into("Recibo_id", New TValue(_Cols.Numero))
            oActualizar.Into("Tipo_id", New TValue(_Cols.Tipo))
            oActualizar.Into("Cliente_id", New TValue(_Cols.Cliente))
            oActualizar.Into("Cobrador_id", New TValue(_Cols.Cobrador))
            oActualizar.Into("Moneda_id", New TValue(_Cols.Moneda))
            oActualizar.Into("Recibo_Fecha", New TValue(_Cols.Fecha))
            oActualizar.Into("Recibo_Monto", New TValue(_Cols.Monto))
            oActualizar.Into("Recibo_Saldo", New TValue(_Cols.Saldo))
            oActualizar.Into("Recibo_Concepto", New TValue(_Cols.Concepto))
            oActualizar.Into("Cierre_Id", New TValue(_Cols.Cierre_Id))
            oActualizar.Into("Operacion_id", New TValue(_Cols.Operacion_Id))
            oActualizar.Into("Recibo_Mora", New TValue(_Cols.Recibo_Mora))
            oActualizar.Into("Saldo_Anterior", New TValue(_Cols.Saldo_Anterior))
            oActualizar.Into("Saldo_Mora_Anterior", New TValue(_Cols.Saldo_Mora_anterior))
            oActualizar.Into("Usuario_id", New TValue(_Cols.Usuario_id))
            ' Cadena_id is filled from _Cols.Empresa, the same value the FAS-side inserts store as
            ' Empresa.
            oActualizar.Into("Cadena_id", New TValue(_Cols.Empresa))

            If oActualizar.Execute Then

                ' The payment rows are inserted only after the header succeeds. The document step
                ' runs only if the payment step succeeds, and its result becomes this method's
                ' result.
                If InsertReciboLDCOMPago() Then
                    Return InsertReciboLDCOMDocumentos(pParamGen)
                Else
                    Return False
                End If

            Else

                ' A failed header insert is logged and its message exposed through _MsgError, and
                ' the payment and document steps are not attempted.
                Metodos.Save_Msg(Me, oActualizar.MSG_Error, "InsertReciboLDCOM")
                _MsgError = oActualizar.MSG_Error
                Return False

            End If

        Catch ex As Exception
            ' Exceptions from any of the three steps end up here and are reported through
            ' _MsgError.
            Metodos.Save_Msg(Me, ex.Message, "InsertReciboLDCOM")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


#End Region

#Region " Métodos Privados "

#End Region

End Class
