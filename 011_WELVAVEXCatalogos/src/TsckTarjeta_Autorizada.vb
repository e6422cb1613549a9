' Reads and writes card-authorization voucher rows in table sckTarjeta_Autorizada through the
' inherited table manager, using the record held in Col as both key and values. Insert works
' inside one transaction on _Transaccion. Unless the record is flagged Sincroniza, it stamps Fecha
' and picks Estado; for a DA on LOGIN it also marks the existing row RE, and it then takes the
' next Detalle_Id from GetNext_Identity. It inserts the row and, for authorizer 6, raises the
' register's Caja_Transaccion_Ficohsa counter. Modify, Modifica_Estado and Exists each act on one
' existing row keyed by the same record fields. The listings and lookups load results into _Data
' or a returned DataSet, reporting failure as False or Nothing with the text in _MsgError.
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Public Class TsckTarjeta_Autorizada
    Inherits TManagerTable

    ''' <summary>
    ''' Record buffer behind Col. Insert, Modify, Exists, GetNext_Identity, Modifica_Estado,
    ''' Obtiene_Voucher_Anular and the cancellation update all read their keys and values from it,
    ''' so it must be filled before any of them is called.
    ''' </summary>
    Dim _Cols As New TRegsckTarjeta_Autorizada

    ''' <summary>
    ''' The connection goes to the base constructor; every query and update here runs on
    ''' _Transaccion.Conexion from the base class.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub
    ''' <summary>
    ''' The getter hands out the same object, so callers fill fields in place. The setter swaps the
    ''' whole reference, and later calls then act on the new record.
    ''' </summary>
    Public Property Col As TRegsckTarjeta_Autorizada
        Set(value As TRegsckTarjeta_Autorizada)
            _Cols = value
        End Set
        Get
            Return _Cols
        End Get
    End Property
    ''' <summary>
    ''' Returns True only after Commit. Any exception, from the cancellation mark, the insert, the
    ''' Caja update or a conversion, goes to the Catch, which rolls back, logs through Save_Msg,
    ''' keeps the text in _MsgError and returns False. No partial write is left behind.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            ' The transaction is opened before the cancellation mark, so the RE update, the new
            ' row and the Caja counter change commit or roll back together.
            _Transaccion.BeginTransaction()

            ' When Sincroniza is True, the record's own Fecha, Estado and Detalle_Id are inserted
            ' unchanged and no cancellation mark is made. Only locally created records get a new
            ' date, state and number.
            If _Cols.Sincroniza = False Then
                _Cols.Fecha = Now
                ' The comparison uses ToUpper, so "login" and "Login" also count. LOGIN rows start
                ' in state AP; every other Entidad starts in EN.
                If _Cols.Entidad.ToUpper = "LOGIN" Then
                    _Cols.Estado = "AP"

                    ' Modicar_TarjetaCancelacion keys on the record's current Detalle_Id. It
                    ' therefore runs before the new Detalle_Id is assigned below, so the row
                    ' marked RE is the one the caller pointed at, not the row about to be
                    ' inserted. Reordering these steps would change which row gets marked.
                    If _Cols.Trans_id = "DA" Then
                        ' The helper has already logged and stored its message. Rethrowing it
                        ' sends control to the Catch, so the transaction is rolled back and Insert
                        ' returns False.
                        If Not Modicar_TarjetaCancelacion() Then
                            Throw New Exception(_MsgError)
                        End If
                    End If

                Else
                    _Cols.Estado = "EN"
                End If
                ' The number is max+1 within the same Entidad, Emp, TipoDoc, Suc, Caja and
                ' Factura, read on the transaction's connection. CInt narrows the Long, so a value
                ' beyond Integer range raises an overflow and the insert is rolled back.
                _Cols.Detalle_Id = CInt(GetNext_Identity())
            End If


            Dim qryInsert As New TInsert(_Transaccion.Conexion)

            With qryInsert
                .Table = "sckTarjeta_Autorizada"
                .Into("Entidad", New TValue(_Cols.Entidad))
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
                .Into("Suc_id", New TValue(_Cols.Suc_Id))
                .Into("Caja_id", New TValue(_Cols.Caja_Id))
                .Into("Factura_id", New TValue(_Cols.Factura_Id))
                .Into("Detalle_Id", New TValue(_Cols.Detalle_Id))
                .Into("Trans_id", New TValue(_Cols.Trans_id))
                ' Tarjeta, Nombre, Referencia and Autorizacion are trimmed and then cut to 20, 35,
                ' 12 and 6 characters; shorter values pass unchanged. For example, a 16-character
                ' Referencia such as "ABC1234567890XYZ" is stored as "ABC123456789". Trim is
                ' called on each value, so none of the four may be Nothing, or the insert fails
                ' and rolls back.
                .Into("Tarjeta", New TValue(Mid(_Cols.Tarjeta.Trim, 1, 20)))
                .Into("Fecha_expira", New TValue(_Cols.Fecha_expira))
                .Into("Nombre", New TValue(Mid(_Cols.Nombre.Trim, 1, 35)))
                .Into("Fecha", New TValue(_Cols.Fecha))
                .Into("Total", New TValue(_Cols.Total))
                .Into("Referencia", New TValue(Mid(_Cols.Referencia.Trim, 1, 12)))
                .Into("Autorizacion", New TValue(Mid(_Cols.Autorizacion.Trim, 1, 6)))
                .Into("Estado", New TValue(_Cols.Estado))
                .Into("Tarjeta_id", New TValue(_Cols.Tarjeta_Id))
                .Into("Cierre_id", New TValue(_Cols.Cierre_Id))
                .Into("Facturado", New TValue(_Cols.Facturado))
                .Into("Usuario_Autoriza", New TValue(_Cols.Usuario_id))
                .Into("Invoice", New TValue(_Cols.Invoice))
                .Into("Autorizador_Id", New TValue(_Cols.Autorizador_Id))
                .Into("Operacion_Id", New TValue(_Cols.Operacion_Id))
                .Into("Guid", New TValue(_Cols.Guid))
                .Into("Codigo_Respuesta", New TValue(_Cols.CodigoRespuesta))
                .Into("Error_Respuesta", New TValue(_Cols.ErrorRespuesta))
                .Into("Transaccion", New TValue(_Cols.Transaccion))
                .Into("Tags", New TValue(_Cols.Tags))
                .Into("Caja_Terminal", New TValue(_Cols.Caja_Terminal))

                .Into("Impuesto_Venta", New TValue(_Cols.Impuesto_Venta))
                .Into("Impuesto_Descuento", New TValue(_Cols.Impuesto_Descuento))

                .Into("MerchantID", New TValue(_Cols.MerchantID))
                .Into("NumeroMerchantID", New TValue(_Cols.NumeroMerchantID))

                ' Sincronizar is always written as 1, whatever the record holds.
                .Into("Sincronizar", New TValue(1))
                .Into("Modo_Entrada", New TValue(_Cols.Modo_Entrada))
                If .Execute Then
                    ' Only rows with authorizer 6 and a non-empty Invoice touch the Caja table.
                    ' CLng requires Invoice to be numeric; otherwise the conversion throws and the
                    ' already executed insert is rolled back with it.
                    If _Cols.Autorizador_Id = 6 And _Cols.Invoice <> "" Then
                        Dim lngInvoice As Long = CLng(_Cols.Invoice)
                        Dim u_Caja As New TUpdate(_Transaccion.Conexion)
                        With u_Caja
                            .Table = "Caja"
                            ' The CASE keeps the larger value, so the counter never goes down.
                            ' With a stored 120 and invoice 118 it stays 120; with invoice 125 it
                            ' becomes 125. The number goes into the expression as the Long's text.
                            .SetValue("Caja_Transaccion_Ficohsa", New TField("", "Case When " & lngInvoice.ToString() & " > Caja_Transaccion_Ficohsa" & _
                                                                             " Then " & lngInvoice.ToString() & _
                                                        " Else Caja_Transaccion_Ficohsa End"))
                            ' The counter row is chosen by the voucher's own Emp_Id, Suc_Id and
                            ' Caja_Id.
                            .Where(New TField("Emp_Id"), , New TValue(_Cols.Emp_Id))
                            .Where(New TField("Suc_Id"), , New TValue(_Cols.Suc_Id))
                            .Where(New TField("Caja_Id"), , New TValue(_Cols.Caja_Id))
                            ' A failed counter update aborts the whole insert, prefixing the
                            ' message so it can be told apart from a failed insert.
                            If Not .Execute Then
                                Throw New Exception("Actualizar Consecutivo 'Caja_Transaccion_Ficohsa': " & .MSG_Error)
                            End If
                        End With
                    End If
                Else
                    Throw New Exception("Insert: " & qryInsert.MSG_Error)
                End If

            End With

            ' Commit is reached only after the insert and, when it applies, the counter update
            ' have both succeeded.
            _Transaccion.Commit()
            Return True
        Catch ex As Exception
            ' Rolling back also undoes the RE mark set by Modicar_TarjetaCancelacion, since it ran
            ' on the same transaction.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates card data, state and response fields on one row matched by Entidad, Emp_id,
    ''' TipoDoc_id, Suc_id, Caja_id, Detalle_Id and Guid; Factura_id is not part of this key. Unlike
    ''' Insert, no transaction is begun here, and values are written without Trim or Mid, so their
    ''' lengths are whatever the record holds.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)

            With Update
                .Table = "sckTarjeta_Autorizada"
                .SetValue("Tarjeta", New TValue(_Cols.Tarjeta))
                .SetValue("Fecha_Expira", New TValue(_Cols.Fecha_expira))
                .SetValue("Nombre", New TValue(_Cols.Nombre))
                .SetValue("Referencia", New TValue(_Cols.Referencia))
                .SetValue("Autorizacion", New TValue(_Cols.Autorizacion))
                .SetValue("Estado", New TValue(_Cols.Estado))
                .SetValue("Tarjeta_Id", New TValue(_Cols.Tarjeta_Id))
                .SetValue("Facturado", New TValue(_Cols.Facturado))
                .SetValue("Invoice", New TValue(_Cols.Invoice))
                .SetValue("Codigo_Respuesta", New TValue(_Cols.CodigoRespuesta))
                .SetValue("Error_Respuesta", New TValue(_Cols.ErrorRespuesta))
                .SetValue("Transaccion", New TValue(_Cols.Transaccion))
                .SetValue("Tags", New TValue(_Cols.Tags))

                .SetValue("Impuesto_Descuento", New TValue(_Cols.Impuesto_Descuento))

                .Where(New TField("Entidad"), , New TValue(_Cols.Entidad))
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_id"), , New TValue(_Cols.Caja_Id))
                .Where(New TField("Detalle_Id"), , New TValue(_Cols.Detalle_Id))
                .Where(New TField("Guid"), , New TValue(_Cols.Guid))

                ' A failed Execute is turned into an exception so the Catch logs it, stores it in
                ' _MsgError and returns False.
                If .Execute() Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
    End Function


    Public Overrides Function ListKey() As Boolean
    End Function



    Public Overrides Function List(Param As ParamFilter) As Boolean
    End Function



    ''' <summary>
    ''' Lists vouchers of one company, branch and authorizer together with the branch name and the
    ''' register terminal. When pBusqueda is 0 the filter is pFactura and pReferencia is ignored;
    ''' any other value filters by pReferencia and ignores pFactura. On success the result replaces
    ''' what Clear removes from _Data and _Eof tells whether it is empty.
    ''' </summary>
    Public Function Lista_Voucher(pEmp_Id As Integer, _
                                  pSucursal As Integer, _
                                  pBusqueda As Integer, _
                                  pFactura As Integer, _
                                  pReferencia As String, _
                                  pFechaDesde As String, _
                                  pFechaHasta As String, _
                                  pAutorizadorId As Integer) As Boolean


        Try

            ' Turns the stored code into a label: AP gives "Aplicado", PR gives "Pendiente de
            ' Anulacion", and anything else falls to "Anulado". With the state filter below, the
            ' only other code that reaches it is RE, the state Modicar_TarjetaCancelacion writes.
            Dim mEstado As New TCase(New TField("A", "Estado"), New TValue("Anulado"), "Estado")
            mEstado.AddWhen(New TValue("AP"), New TValue("Aplicado"))
            mEstado.AddWhen(New TValue("PR"), New TValue("Pendiente de Anulacion"))


            Dim qrylista As New TQuery(_Transaccion.Conexion)
            With qrylista
                .Selected(New TField("A", "Emp_Id", "Emp_Id"))
                .Selected(New TField("B", "Suc_Nombre", "Suc_Nombre"))
                .Selected(New TField("A", "Caja_Id", "Caja"))
                .Selected(New TField("A", "TipoDoc_id", "TipoDoc_id"))
                .Selected(New TField("A", "Factura_Id", "Factura"))
                .Selected(New TField("A", "Fecha", "Fecha"))
                .Selected(New TField("A", "Total", "Total"))
                .Selected(New TField("A", "Autorizacion", "Autorizacion"))
                .Selected(New TField("A", "Referencia", "Referencia"))
                .Selected(New TField("A", "Tags", "Tags"))
                .Selected(New TField("A", "Tarjeta", "Tarjeta"))
                ' The terminal shown comes from autorizador_x_caja (AxC_Caja_Terminal) under the
                ' alias Caja_Terminal, not from the voucher's own Caja_Terminal column.
                .Selected(New TField("C", "AxC_Caja_Terminal", "Caja_Terminal"))
                .Selected(New TField("A", "Nombre", "Cliente_Nombre"))
                .Selected(New TField("A", "Impuesto_Venta", "Impuesto_Venta"))
                .Selected(New TField("A", "Impuesto_Descuento", "Impuesto_Descuento"))
                .Selected(New TField("A", "Entidad", "Entidad"))
                .Selected(mEstado)
                .Selected(New TField("A", "Modo_Entrada", "Modo_Entrada"))
                .From(New TFrom("sckTarjeta_Autorizada", "A", True))
                .From(New TFrom("Sucursal", "B", True))
                .From(New TFrom("autorizador_x_caja", "C", True))
                ' These three are the caller's filters. The Where calls that follow compare
                ' columns with columns and act as the join between A, B and C.
                .Where(New TField("A", "Emp_Id"), , New TValue(pEmp_Id))
                .Where(New TField("A", "Suc_Id"), , New TValue(pSucursal))
                .Where(New TField("A", "Autorizador_Id"), , New TValue(pAutorizadorId))
                If pBusqueda = 0 Then
                    .Where(New TField("A", "Factura_Id"), , New TValue(pFactura))
                Else
                    .Where(New TField("A", "Referencia"), , New TValue(pReferencia))
                End If
                .Where(New TField("A", "Emp_Id"), , New TField("B", "Emp_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("B", "Suc_Id"))
                .Where(New TField("A", "Emp_Id"), , New TField("C", "Emp_Id"))
                .Where(New TField("A", "Autorizador_Id"), , New TField("C", "Autorizador_Id"))
                .Where(New TField("A", "Suc_Id"), , New TField("C", "Suc_Id"))
                .Where(New TField("A", "Caja_Id"), , New TField("C", "Caja_Id"))
                ' A voucher is listed only when its Operacion_Id equals the Tarjeta_Operacion_Id
                ' set for its register and authorizer in autorizador_x_caja.
                .Where(New TField("A", "Operacion_Id"), , New TField("C", "Tarjeta_Operacion_Id"))
                ' The set holds AP, PR and RE, so vouchers in any other state are not listed.
                .Where(New TField("A", "Estado"), OperadoresFiltros.En, New TConjunto("'AP','PR','RE'"))
                ' The date range is applied only when pFechaDesde is non-empty, and then
                ' pFechaHasta is applied as given. A lone pFechaHasta is ignored. Both ends are
                ' inclusive and compare text in YYYYMMdd form, which sorts like the dates it
                ' encodes, so the parameters must use that same form.
                If pFechaDesde <> String.Empty Then
                    .Where(New TDateTOString(New TField("A", "Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.MayorOIgual, New TValue(pFechaDesde))
                    .Where(New TDateTOString(New TField("A", "Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.MenorOIgual, New TValue(pFechaHasta))
                End If

                ' Rows come back grouped by register number.
                .OrdenBy(New TField("A", "Caja_Id"), TipoOrden.Ascendente)

                ' _Eof is True for an empty result. Clear is called before the new table is added,
                ' so _Data ends up holding this listing.
                If (.Open) Then
                    _Eof = (.RowCount <= 0)
                    Clear()
                    _Data.Tables.Add(.Data)
                    _MsgError = ""
                    Return True
                Else
                    Save_Msg(Me, .MSG_Error, "Lista Voucher")
                    _MsgError = .MSG_Error
                    Return False
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the voucher the record points at for cancellation, matching Emp_Id, TipoDoc_Id,
    ''' Suc_Id, Caja_Id, Autorizador_Id and Referencia together with the Trans_id/Estado pairs AV
    ''' with AP and DA with PR. It succeeds only when exactly one row matches and its invoice has no
    ''' entry in Factura_Devolucion. The row is then appended to _Data. Failures are not passed to
    ''' Save_Msg; only _MsgError is set.
    ''' </summary>
    Public Function Obtiene_Voucher_Anular() As Boolean
        Dim dsAnular As DataSet = Nothing
        Try
            ' Without a transaction object one is created here, so the lookup can run on a fresh
            ' instance.
            If IsNothing(_Transaccion) Then
                _Transaccion = New TTransaction
            End If

            Dim QryAnula As New TQuery(_Transaccion.Conexion)
            With QryAnula
                .Selected(New TField("FPT", "Entidad"))
                .Selected(New TField("FPT", "Emp_id"))
                .Selected(New TField("FPT", "TipoDoc_id"))
                .Selected(New TField("FPT", "Suc_id"))
                .Selected(New TField("FPT", "Caja_id"))
                .Selected(New TField("FPT", "Factura_id"))
                .Selected(New TField("FPT", "Detalle_Id"))
                .Selected(New TField("FPT", "Trans_id"))
                ' Several columns come back under other names (Tarjeta as Numero, Autorizacion as
                ' Aprovacion, Transaccion as Cod_Sucursal, Caja_Terminal as Cod_Caja), and whoever
                ' reads the result must use these aliases.
                .Selected(New TField("FPT", "Tarjeta", "Numero"))
                .Selected(New TField("FPT", "Fecha_expira"))
                .Selected(New TField("FPT", "Nombre"))
                .Selected(New TField("FPT", "Fecha"))
                .Selected(New TField("FPT", "Total", "Total"))
                .Selected(New TField("FPT", "Referencia"))
                .Selected(New TField("FPT", "Autorizacion", "Aprovacion"))
                .Selected(New TField("FPT", "Estado"))
                .Selected(New TField("FPT", "Tarjeta_id"))
                .Selected(New TField("FPT", "Cierre_id"))
                .Selected(New TField("FPT", "Facturado"))
                .Selected(New TField("FPT", "Usuario_Autoriza"))
                .Selected(New TField("FPT", "Invoice"))
                .Selected(New TField("FPT", "Autorizador_Id"))
                .Selected(New TField("FPT", "Operacion_Id"))
                .Selected(New TField("FPT", "Guid"))
                .Selected(New TField("FPT", "Codigo_Respuesta"))
                .Selected(New TField("FPT", "Error_Respuesta"))

                .Selected(New TField("FPT", "Transaccion", "Cod_Sucursal"))
                .Selected(New TField("FPT", "Tags"))
                .Selected(New TField("FPT", "Caja_Terminal", "Cod_Caja"))
                .Selected(New TField("FPT", "Impuesto_Venta"))
                .Selected(New TField("FPT", "Impuesto_Descuento"))
                .Selected(New TField("FPT", "MerchantID"))
                .Selected(New TField("FPT", "NumeroMerchantID"))
                .Selected(New TField("FPT", "Modo_Entrada"))
                .From(New TFrom("sckTarjeta_Autorizada", "FPT", True))
                .Where(New TField("FPT", "Emp_Id"), , New TValue(_Cols.Emp_Id))

                .Where(New TField("FPT", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("FPT", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("FPT", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("FPT", "Autorizador_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Autorizador_Id))

                .Where(New TField("FPT", "Referencia"), OperadoresFiltros.Igual, New TValue(_Cols.Referencia))

                .WhereOR(False, True, _
                       New TWhere(New TField("FPT", "Trans_id"), OperadoresFiltros.Igual, New TValue("AV")), _
                       New TWhere(New TField("FPT", "Estado"), OperadoresFiltros.Igual, New TValue("AP")), Nothing)

                .WhereOR(False, False, _
                       New TWhere(New TField("FPT", "Trans_id"), OperadoresFiltros.Igual, New TValue("DA")), _
                       New TWhere(New TField("FPT", "Estado"), OperadoresFiltros.Igual, New TValue("PR")), Nothing)

                If (.Open()) Then

                    ' Requires exactly one match. Zero rows and two or more rows both end with the
                    ' same "already has an annulment" message.
                    If .RowCount = 1 Then

                        Dim lngFacturaId As Long
                        ' The invoice number comes from the matched row, not from the record. A
                        ' DBNull there fails the conversion and the method returns False.
                        lngFacturaId = .Data.Rows(0)("Factura_id")

                        Dim qryDevolucion As New TQuery(_Transaccion.Conexion)
                        With qryDevolucion
                            .Selected(New TField("A", "Factura_Id"))
                            .From(New TFrom("Factura_Devolucion", "A", True))
                            ' The return lookup mixes sources: company, document type, branch and
                            ' register come from the record, and the invoice number from the
                            ' matched voucher.
                            .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            .Where(New TField("A", "TipoDoc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                            .Where(New TField("A", "Suc_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            .Where(New TField("A", "Caja_Factura"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                            .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(lngFacturaId))
                            If .Open Then
                                ' Any return on the invoice blocks the cancellation, whatever its
                                ' amount.
                                If .RowCount > 0 Then
                                    Throw New Exception("El factura asociada al voucher ya tiene una devolución")
                                End If

                            Else
                                Throw New Exception(.MSG_Error)

                            End If
                        End With

                        ' Unlike Lista_Voucher, Clear is not called before the table is added.
                        _Data.Tables.Add(.Data)
                        _MsgError = ""
                        Return True
                    Else
                        Throw New Exception("El número de referencia ya tiene una anulación asociada")
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''Esta funcion busca las formas de pago asociadas al autorizador automático
    Public Function Obtiene_FormasPagoTarjetasAutomaticas(pEmpId As Integer, _
                                    pTipoDoc_Id As Integer, _
                                    pSuc_Id As Integer, _
                                    pCaja_Id As Integer, _
                                    pFactura_Id As Long, _
                                    pGuid As String) As DataSet
        ' Returns a DataSet named FormasPagoTarjetas with the AV rows in state AP for one invoice
        ' and Guid. The result is Nothing both when nothing matches and when the query fails, and
        ' in the failure case only _MsgError tells the two apart. The connection is closed
        ' afterwards in either case.
        Dim dsAnular As DataSet = Nothing
        Try
            If IsNothing(_Transaccion) Then
                _Transaccion = New TTransaction
            End If

            Dim QryAnula As New TQuery(_Transaccion.Conexion)
            With QryAnula
                .Selected(New TField("FPT", "Entidad"))
                .Selected(New TField("FPT", "Emp_id"))
                .Selected(New TField("FPT", "TipoDoc_id"))
                .Selected(New TField("FPT", "Suc_id"))
                .Selected(New TField("FPT", "Caja_id"))
                .Selected(New TField("FPT", "Factura_id"))
                .Selected(New TField("FPT", "Detalle_Id"))
                .Selected(New TField("FPT", "Trans_id"))
                .Selected(New TField("FPT", "Tarjeta", "Numero"))
                .Selected(New TField("FPT", "Fecha_expira"))
                .Selected(New TField("FPT", "Nombre"))
                .Selected(New TField("FPT", "Fecha"))
                .Selected(New TField("FPT", "Total", "Total"))
                .Selected(New TField("FPT", "Referencia"))
                .Selected(New TField("FPT", "Autorizacion", "Aprovacion"))
                .Selected(New TField("FPT", "Estado"))
                .Selected(New TField("FPT", "Tarjeta_id"))
                .Selected(New TField("FPT", "Cierre_id"))
                .Selected(New TField("FPT", "Facturado"))
                .Selected(New TField("FPT", "Usuario_Autoriza"))
                .Selected(New TField("FPT", "Invoice"))
                .Selected(New TField("FPT", "Autorizador_Id"))
                .Selected(New TField("FPT", "Operacion_Id"))
                .Selected(New TField("FPT", "Guid"))
                .Selected(New TField("FPT", "Codigo_Respuesta"))
                .Selected(New TField("FPT", "Error_Respuesta"))
                .Selected(New TField("FPT", "Transaccion", "Cod_Sucursal"))
                .Selected(New TField("FPT", "Tags"))
                .Selected(New TField("FPT", "Caja_Terminal", "Cod_Caja"))
                .Selected(New TField("FPT", "Impuesto_Venta"))
                .Selected(New TField("FPT", "Impuesto_Descuento"))
                .Selected(New TField("FPT", "MerchantID"))
                .Selected(New TField("FPT", "NumeroMerchantID"))
                .Selected(New TField("FPT", "Modo_Entrada"))
                .From(New TFrom("sckTarjeta_Autorizada", "FPT", True))
                .Where(New TField("FPT", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpId))
                .Where(New TField("FPT", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(pTipoDoc_Id))
                .Where(New TField("FPT", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("FPT", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_Id))
                .Where(New TField("FPT", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFactura_Id))
                .Where(New TField("FPT", "Guid"), OperadoresFiltros.Igual, New TValue(pGuid))
                ' Only approved sales (Trans_id AV, Estado AP) are returned. Rows already
                ' reversed, pending cancellation or in any other state are left out.
                .Where(New TField("FPT", "Trans_id"), OperadoresFiltros.Igual, New TValue("AV"))
                .Where(New TField("FPT", "Estado"), OperadoresFiltros.Igual, New TValue("AP"))
                ' Detalle_Id is handed out as max+1 per invoice by GetNext_Identity, so this order
                ' is the order in which the payments were recorded.
                .OrdenBy(New TField("FPT", "Detalle_Id"), TipoOrden.Ascendente)

                If (.Open()) Then
                    If .RowCount > 0 Then
                        dsAnular = New DataSet("FormasPagoTarjetas")
                        dsAnular.Tables.Add(.Data())
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            _MsgError = ex.Message
        End Try

        ' Close sits outside the Try, so it also runs after a failed query, and the connection is
        ' closed whatever the outcome.
        _Transaccion.Conexion.Close()
        Return dsAnular
    End Function

    ''' <summary>
    ''' Confirms that the row with the record's full key (Entidad through Detalle_Id, plus Guid)
    ''' holds the same data. Trans_id, Tarjeta, Referencia and Autorizacion must be equal, Fecha
    ''' must lie less than 5 minutes from the record's in either direction, and Total must differ by
    ''' less than 0.01. For example, stored 100.00 against 100.004 passes and against 100.02 fails,
    ''' and 4 minutes apart passes while 5 does not.
    ''' </summary>
    Public Function Exists() As Boolean
        Try
            Dim qryExiste As New TQuery(_Transaccion.Conexion)
            With qryExiste
                .Selected(New TField("A", "Trans_id"))
                .Selected(New TField("A", "Tarjeta"))
                .Selected(New TField("A", "Fecha"))
                .Selected(New TField("A", "Total"))
                .Selected(New TField("A", "Referencia"))
                .Selected(New TField("A", "Autorizacion"))
                ' The row is read without a transaction of its own, on whatever connection
                ' _Transaccion currently holds.
                .From(New TFrom("sckTarjeta_Autorizada", "A", False))
                .Where(New TField("A", "Entidad"), , New TValue(_Cols.Entidad))
                .Where(New TField("A", "Emp_Id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
                .Where(New TField("A", "Suc_Id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), , New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), , New TValue(_Cols.Factura_Id))
                .Where(New TField("A", "Detalle_Id"), , New TValue(_Cols.Detalle_Id))
                .Where(New TField("A", "Guid"), , New TValue(_Cols.Guid))

                If .Open() Then
                    If .RowCount > 0 AndAlso .Data.Rows(0).Item("Trans_id") = _Cols.Trans_id And _
                            .Data.Rows(0).Item("Tarjeta") = _Cols.Tarjeta And _
                            Math.Abs(DateDiff(DateInterval.Minute, CDate(.Data.Rows(0).Item("Fecha")), _Cols.Fecha)) < 5 And _
                            Math.Abs(.Data.Rows(0).Item("Total") - _Cols.Total) < 0.01 And _
                            .Data.Rows(0).Item("Referencia") = _Cols.Referencia And _
                            .Data.Rows(0).Item("Autorizacion") = _Cols.Autorizacion Then
                        Return True
                    End If
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
            ' False covers both a missing row and a row whose fields differ.
            Return False
        Catch ex As Exception
            ' A query error also yields False, so only _MsgError tells a failure apart from a
            ' plain non-match.
            Save_Msg(Me, ex.Message, "Exists")
            _MsgError = ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Guid and Detalle_Id are not in the filter, so every row of one invoice shares a single
    ''' sequence whatever its Guid. Failures are thrown instead of returned, which lets Insert roll
    ''' back.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim qryID As New TQuery(_Transaccion.Conexion)
        With qryID
            .Selected(New TMax(New TField("A", "Detalle_id"), "Maximo"))
            .From(New TFrom("sckTarjeta_Autorizada", "A", True))
            .Where(New TField("A", "Entidad"), , New TValue(_Cols.Entidad))
            .Where(New TField("A", "Emp_id"), , New TValue(_Cols.Emp_Id))
            .Where(New TField("A", "TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
            .Where(New TField("A", "Suc_id"), , New TValue(_Cols.Suc_Id))
            .Where(New TField("A", "Caja_id"), , New TValue(_Cols.Caja_Id))
            .Where(New TField("A", "Factura_id"), , New TValue(_Cols.Factura_Id))

            If .Open() Then
                If Not IsDBNull(.Data.Rows(0).Item("Maximo")) Then
                    ' Numbering is per Entidad, Emp, TipoDoc, Suc, Caja and Factura. If 1, 2 and 3
                    ' exist, the next is 4. When no rows exist the result is 1; a failed query
                    ' raises its error.
                    Return .Data.Rows(0).Item("Maximo") + 1
                Else
                    Return 1
                End If
            Else
                Throw New Exception(.MSG_Error)
            End If
        End With

    End Function

    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Marks the row the record points at (Entidad, Emp_id, TipoDoc_id, Suc_id, Caja_id, Factura_id
    ''' and Detalle_Id, without Guid) as RE. It runs on the transaction Insert has opened, so the
    ''' mark commits or rolls back with the new row. On failure it logs, stores the text and returns
    ''' False, and Insert turns that into an exception.
    ''' </summary>
    Private Function Modicar_TarjetaCancelacion() As Boolean
        Try

            Dim Update As New TUpdate(_Transaccion.Conexion)
            With Update
                .Table = "sckTarjeta_Autorizada"
                ' RE is one of the three states Lista_Voucher accepts, and its CASE shows it as
                ' "Anulado".
                .SetValue("Estado", New TValue("RE"))


                .Where(New TField("Entidad"), , New TValue(_Cols.Entidad))

                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_id"), , New TValue(_Cols.Caja_Id))
                .Where(New TField("Factura_id"), , New TValue(_Cols.Factura_Id))
                .Where(New TField("Detalle_Id"), , New TValue(_Cols.Detalle_Id))


                If .Execute Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Rewrites Trans_Id, Estado and the response fields on the row keyed like the cancellation
    ''' mark (through Detalle_Id, without Guid). It runs without starting a transaction. Failures
    ''' are logged, stored in _MsgError and returned as False.
    ''' </summary>
    Public Function Modifica_Estado() As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)

            With Update
                .Table = "sckTarjeta_Autorizada"
                ' Invoice is written only when non-empty, so an empty value keeps the stored one.
                ' In VB string comparison Nothing counts as empty here too.
                If _Cols.Invoice <> "" Then
                    .SetValue("Invoice", New TValue(_Cols.Invoice))
                End If
                .SetValue("Trans_Id", New TValue(_Cols.Trans_id))
                .SetValue("Estado", New TValue(_Cols.Estado))
                .SetValue("Codigo_Respuesta", New TValue(_Cols.CodigoRespuesta))
                .SetValue("Error_Respuesta", New TValue(_Cols.ErrorRespuesta))

                .Where(New TField("Entidad"), , New TValue(_Cols.Entidad))
                .Where(New TField("Emp_id"), , New TValue(_Cols.Emp_Id))
                .Where(New TField("TipoDoc_id"), , New TValue(_Cols.TipoDoc_id))
                .Where(New TField("Suc_id"), , New TValue(_Cols.Suc_Id))
                .Where(New TField("Caja_id"), , New TValue(_Cols.Caja_Id))
                .Where(New TField("Factura_id"), , New TValue(_Cols.Factura_Id))
                .Where(New TField("Detalle_Id"), , New TValue(_Cols.Detalle_Id))


                If .Execute() Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lista_Voucher for one register: the card authorizer is the one autorizador_x_caja assigns
    ''' to pCaja_Id in that branch (the first when several). pConexion is the caller's context.
    ''' A register with no authorizer gives False with the reason in MSG_Error.
    ''' </summary>
    Public Function Lista_Voucher(pConexion As String, pEmp_Id As Integer, pSucursal As Integer, pCaja_Id As Integer,
                                  pBusqueda As Integer, pFactura As Integer, pReferencia As String,
                                  pFechaDesde As String, pFechaHasta As String) As Boolean
        Try
            ' The lookup runs on this instance's _Transaccion connection.
            Dim qryAutorizador As New TQuery(_Transaccion.Conexion)
            qryAutorizador.Selected(New TField("C", "Autorizador_Id"))
            qryAutorizador.From(New TFrom("autorizador_x_caja", "C", True))
            qryAutorizador.Where(New TField("C", "Emp_Id"), , New TValue(pEmp_Id))
            qryAutorizador.Where(New TField("C", "Suc_Id"), , New TValue(pSucursal))
            qryAutorizador.Where(New TField("C", "Caja_Id"), , New TValue(pCaja_Id))
            If Not qryAutorizador.Open Then
                Save_Msg(Me, qryAutorizador.MSG_Error, "Lista Voucher")
                _MsgError = qryAutorizador.MSG_Error
                Return False
            End If
            ' A register without an authorizer is not passed to Save_Msg; only _MsgError is set.
            If qryAutorizador.RowCount <= 0 Then
                _MsgError = "La caja no tiene autorizador asignado"
                Return False
            End If
            ' Only the first authorizer row is used. pCaja_Id serves only to choose it: the
            ' delegated query filters by company, branch and authorizer, so vouchers from other
            ' registers of the branch with the same authorizer can also be listed.
            Return Lista_Voucher(pEmp_Id, pSucursal, pBusqueda, pFactura, pReferencia, pFechaDesde, pFechaHasta,
                                 CInt(qryAutorizador.Data.Rows(0).Item("Autorizador_Id")))
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
