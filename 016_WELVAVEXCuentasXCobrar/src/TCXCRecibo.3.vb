' Creates and applies customer receivable receipts, reads note-number counters, and searches
' receipts. Aplicar drives a fixed sequence of insert and update helpers inside one or two
' database transactions. _Transaccion is always used, and _Transaccion_FAS is also used only when
' the configured financial interface is Sage. Helpers report failure by returning False and
' leaving text in _MsgError. The callers turn that into an exception, so a single handler rolls
' back and keeps that message. Query results are published through _Data, _Eof and _Cols for the
' caller to read after a True return.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES.Metodos

Partial Public Class TCXCRecibo
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the current value of the counter row keyed by this name and company, read through
    ''' the FAS connection, without incrementing it. If no row exists yet, the method creates one
    ''' with Value 1 and returns 1, so the first call for a new company yields 1. Returns -1 on any
    ''' query, insert or runtime failure, with the reason logged and stored in _MsgError.
    ''' </summary>
    Public Function SiguienteNotaID(ByVal pEmpresa As Integer) As Integer
        Try
            Dim Qy As New TQuery(_Transaccion_FAS.Conexion)
            Qy.Selected(New TField("A", "value"))
            Qy.From(New TFrom("cxc_Contadores", "A", True))
            Qy.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0003"))
            Qy.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    ' Marks data as present and clears loaded state before returning the counter
                    ' value.
                    _Eof = False
                    Clear()
                    Return Qy.Data.Rows(0).Item("Value")
                Else
                    Dim ins As New TInsert(_Transaccion_FAS.Conexion)
                    ins.Table = "cxc_Contadores"
                    ins.Into("Empresa", New TValue(pEmpresa))
                    ins.Into("Nombre", New TValue("TIPODOCU0003"))
                    ins.Into("Value", New TValue(1))
                    ins.Into("Fecha_Actualizacion", New TValue(Now))
                    If ins.Execute() Then
                        Return 1
                    Else
                        Save_Msg(Me, ins.MSG_Error, "SiguienteNotaID")
                        _MsgError = ins.MSG_Error
                        Return -1
                    End If
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, "SiguienteNotaID")
                _MsgError = Qy.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "SiguienteNotaID")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Follows the same logic as SiguienteNotaID against a differently named counter row: it reads
    ''' the value unchanged, seeds the counter at 1 if it is missing, and returns -1 on failure.
    ''' </summary>
    Public Function SiguienteNotaDebitoID(ByVal pEmpresa As Integer) As Integer
        Try
            Dim Qy As New TQuery(_Transaccion_FAS.Conexion)
            Qy.Selected(New TField("A", "value"))
            Qy.From(New TFrom("cxc_Contadores", "A", True))
            Qy.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue("TIPODOCU0004"))
            Qy.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(pEmpresa))
            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Return Qy.Data.Rows(0).Item("Value")
                Else
                    Dim ins As New TInsert(_Transaccion_FAS.Conexion)
                    ins.Table = "cxc_Contadores"
                    ins.Into("Empresa", New TValue(pEmpresa))
                    ins.Into("Nombre", New TValue("TIPODOCU0004"))
                    ins.Into("Value", New TValue(1))
                    ins.Into("Fecha_Actualizacion", New TValue(Now))
                    If ins.Execute() Then
                        Return 1
                    Else
                        Save_Msg(Me, ins.MSG_Error, "SiguienteNotaDebitoID")
                        _MsgError = ins.MSG_Error
                        Return -1
                    End If
                End If
            Else
                Save_Msg(Me, Qy.MSG_Error, "SiguienteNotaDebitoID")
                _MsgError = Qy.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "SiguienteNotaDebitoID")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Applies the current receipt held in _Cols, and optionally the notes held in _ColsNota and
    ''' _ColsNotaMora, as one unit. pNumRecibo returns "ID:" followed by the receipt number. Any
    ''' helper returning False is turned into an exception so that the catch block rolls back every
    ''' transaction that was opened. Returns False without opening a transaction if the general
    ''' parameters cannot be loaded.
    ''' </summary>
    Public Function Aplicar(ByVal pCuenta As String, ByVal pDescripcion As String, ByVal pCuenta_Nota As String, ByVal pCuenta_NotaMora As String, ByRef pNumRecibo As String) As Boolean

        Dim oParametrosGeneral As TParametrosGeneral = New TParametrosGeneral(_Transaccion.Conexion)

        Try
            If oParametrosGeneral.Load() Then
                ' The FAS transaction is opened first and only for the Sage interface, so the
                ' later commit and rollback must check the same condition.
                If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then
                    _Transaccion_FAS.BeginTransaction()
                End If
                _Transaccion.BeginTransaction()

                'Si es una empresa tipo DIVERSA
                If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then
                    ' Under Sage the receipt row is inserted before its number is read into
                    ' pNumRecibo, and the account, payment forms and installment are recorded
                    ' afterwards in that order.
                    If Not Insert() Then
                        Throw New Exception(_MsgError)
                    End If

                    pNumRecibo = "ID:" & _Cols.Numero
                    If Not Insertar_Cuenta(pCuenta, pDescripcion) Then
                        Throw New Exception(_MsgError)
                    End If

                    If Not Insertar_Recibo_Forma_Pago() Then
                        Throw New Exception(_MsgError)
                    End If

                    If Not aplicarCuota() Then
                        Throw New Exception(_MsgError)
                    End If
                Else
                    ' Without Sage, no receipt row is inserted here; the number is taken from
                    ' GetNext_Identity instead.
                    _Cols.Numero = GetNext_Identity()
                    pNumRecibo = "ID:" & _Cols.Numero
                End If

                ' Runs for both interface types, after the receipt number has been set in either
                ' branch.
                If Not InsertReciboLDCOM(oParametrosGeneral) Then
                    Throw New Exception(_MsgError)
                End If

                If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then

                    If Not IsNothing(_ColsNota) Then
                        'Se trunca el concepto para que encaje en la tabla de CXC_Notas
                        If _ColsNota.Concepto.Length > 240 Then
                            _ColsNota.Concepto = _ColsNota.Concepto.Substring(0, 240) & " y otros"
                        End If

                        If Not Insertar_Nota() Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not Insertar_DetalleNotasCuentas(pCuenta_Nota) Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not Insertar_DetalleDocumentos() Then
                            Throw New Exception(_MsgError)
                        End If

                        ' The client balance is adjusted by the receipt amount plus the note
                        ' amount together. The else branch uses actualizaSaldoCliente and
                        ' insertarDocumentos instead.
                        If Not Actualizar_Saldo_Cliente(_Cols.Monto + _ColsNota.Monto) Then
                            Throw New Exception(_MsgError)
                        End If

                    Else
                        If Not actualizaSaldoCliente() Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not insertarDocumentos() Then
                            Throw New Exception(_MsgError)
                        End If

                    End If

                End If

                ' Guide settlement runs for every interface type, after the note handling and
                ' before the late-interest steps.
                If Not LiquidarGuias() Then
                    Throw New Exception(_MsgError)
                End If

                'Si es una empresa tipo DIVERSA
                If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then

                    If Not IsNothing(_ColsNotaMora) Then

                        'Se trunca el concepto para que encaje en la tabla de CXC_Notas
                        If _ColsNotaMora.Concepto.Length > 240 Then
                            _ColsNotaMora.Concepto = _ColsNotaMora.Concepto.Substring(0, 240) & " y otros"
                        End If

                        ' The receivables parameters are loaded just before the late-interest note
                        ' is inserted.
                        If Not Obtener_ParametrosCxC() Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not Insertar_NotaMora() Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not Insertar_DetalleNotasCuentas_Mora(pCuenta_NotaMora) Then
                            Throw New Exception(_MsgError)
                        End If

                        If Not Insertar_DetalleDocumentos_Mora() Then
                            Throw New Exception(_MsgError)
                        End If

                    End If

                    ' Runs under Sage whether or not a late-interest note was supplied.
                    If Not Ejecutar_MoraPago() Then
                        Throw New Exception(_MsgError)
                    End If

                End If

                ' The main transaction is committed first. The FAS commit has its own handler, so
                ' a failure there logs the error and returns False without reaching the outer
                ' rollback.
                _Transaccion.Commit()
                'Si es una empresa tipo DIVERSA
                Try
                    If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then
                        _Transaccion_FAS.Commit()
                    End If
                Catch ex As Exception
                    Save_Msg(Me, ex.Message, "Aplicar")
                    _MsgError = ex.Message
                    Return False
                End Try

                'Recalcula las facturas vencidas
                'y por cobrar
                If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then
                    ' Overdue and pending invoices are recalculated only after both commits have
                    ' succeeded.
                    Cliente_FacturasVencidas()
                End If
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            _Transaccion.RollBack()

            'Si es una empresa tipo DIVERSA
            If oParametrosGeneral.Param.Interfaz_Financiera = TTipoInterfaz.Sage Then
                _Transaccion_FAS.RollBack()
            End If

            ' Keeps the helper's message when one was set; otherwise a generic message is stored.
            If _MsgError = "" Then _MsgError = "Error en la aplicacion del recibo."

            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the receipt for the LDCOM side and then queues its ticket with the "AP" code, both
    ''' inside _Transaccion. A failure in either step rolls back both. _MsgError keeps the helper's
    ''' text, or a generic message when that text is empty.
    ''' </summary>
    Public Function Aplicar_LDCOM() As Boolean

        Try

            _Transaccion.BeginTransaction()

            If Insertar_ReciboLDCOM() Then

                If Not TicketColaAcumulado_ReciboCxC("AP") Then
                    Throw New Exception(_MsgError)
                End If

            Else
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()
            Return True

        Catch ex As Exception

            _Transaccion.RollBack()

            If String.IsNullOrEmpty(_MsgError) Then
                _MsgError = "Error en la aplicacion del recibo."
            End If

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Loads rows from cxc_DetalleDocumentos whose parent document type is 3 and whose detail
    ''' document matches this receipt's company, type and number. Each row gives the parent number,
    ''' aliased as Numero, along with its date and amount. The result is appended to _Data without
    ''' clearing it first, so it sits beside any tables already loaded.
    ''' </summary>
    Public Function Obtener_Notas_Credito_Asociadas() As Boolean

        Try

            Dim Qy As New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("A", "NumDocPadre", "Numero"))
            Qy.Selected(New TField("A", "Fecha"))
            Qy.Selected(New TField("A", "Abono"))
            Qy.From(New TFrom("cxc_DetalleDocumentos", "A", True))
            Qy.Where(New TField("A", "id_empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qy.Where(New TField("A", "TipoDocPadre"), OperadoresFiltros.Igual, New TValue(3))
            Qy.Where(New TField("A", "TipoDocDetalle"), OperadoresFiltros.Igual, New TValue(_Cols.tipodoc))
            Qy.Where(New TField("A", "NumDocDetalle"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If Qy.Open() Then
                _Data.Tables.Add(Qy.Data)
                Return True
            Else
                Save_Msg(Me, Qy.MSG_Error, "Obtener_Notas_Credito_Asociadas")
                _MsgError = Qy.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Obtener_Notas_Credito_Asociadas")
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Looks up a row in the FAS Catalogo table by company and account code. On success the found
    ''' ID is returned through _MsgError rather than a return value. Returns False when no row
    ''' matches or the query fails; in those cases _MsgError is left unchanged, and it is set only
    ''' when an exception is caught.
    ''' </summary>
    Public Function Obtener_Cuenta_Id(ByVal pCadena_Id As Integer, ByVal pCuenta As String) As Boolean
        Try
            Dim Qy As New TQuery(_Transaccion_FAS.Conexion)
            Qy.Selected(New TField("ID"))
            Qy.From(New TFrom("Catalogo", True))
            Qy.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(pCadena_Id))
            Qy.Where(New TField("Cuenta"), OperadoresFiltros.Igual, New TValue(pCuenta))
            If Qy.Open Then
                If Qy.RowCount > 0 Then
                    _MsgError = Qy.Data.Rows(0).Item("ID")
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Resolves the client first, then the account IDs, and only then inserts, because each step
    ''' depends on the previous one. The first step that fails stops the chain and returns False,
    ''' leaving whatever _MsgError that step set.
    ''' </summary>
    Public Function Insertar_Nota_CxC() As Boolean
        Try

            If Not Obtener_Cliente_CXC() Then
                Return False
            End If

            If Not Obtener_ID_Cuentas() Then
                Return False
            End If

            If Not Insert() Then
                Return False
            End If

            Return True

        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insertar_Factura_CxC")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Searches purchase-type receipts for one company and branch, joined to Sucursal by company
    ''' and branch. The result is ordered by branch name ascending, then by receipt ID descending.
    ''' Param.TipoFiltro selects one of three filters: exact receipt ID, date range, or a set of
    ''' client IDs. A client-set search adds a date range only when both dates are later than
    ''' 1900-01-01.
    ''' </summary>
    Public Function List_Recibo_Para_Busqueda(ByVal Param As ParamFilter) As Boolean
        Try

            Dim Qy As New TQuery(_Transaccion.Conexion)
            Qy.Selected(New TField("S", "Suc_Id", "Sucursal"))
            Qy.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            ' Constant zero columns give the result the same column names as other search lists.
            Qy.Selected(New TValue(0, "TipoDoc_id"))
            Qy.Selected(New TField("A", "Caja_Id", "Caja"))
            Qy.Selected(New TField("A", "Recibo_Id", "Factura"))
            Qy.Selected(New TField("A", "Recibo_Fecha", "Fecha"))
            Qy.Selected(New TField("A", "Cliente_Id", "Cliente"))
            Qy.Selected(New TField("A", "Recibo_Monto", "Monto"))
            Qy.Selected(New TField("A", "Cliente_Id"))
            Qy.Selected(New TValue(0, "Usuario_Id"))


            Qy.From(New TFrom("Sucursal", "S", True))
            Qy.From(New TFrom("CXC_Recibo", "A", True))
            Qy.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Qy.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Qy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Qy.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' A Caja of zero or less means all cash registers.
            If Param.Caja > 0 Then
                Qy.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Param.Caja))
            End If

            If Param.TipoFiltro = TParam.Numero Then
                Qy.Where(New TField("A", "Recibo_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            ElseIf Param.TipoFiltro = TParam.Fecha Then
                Qy.Where(New TField("A", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                ' The upper bound is midnight after FechaHasta, so receipts at any time on the
                ' last day are still included.
                Qy.Where(New TField("A", "Recibo_Fecha"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))
            ElseIf Param.TipoFiltro = TParam.Nombre Then
                If Param.FechaDesde.Date > "1900/01/01" And Param.FechaHasta.Date > "1900/01/01" Then
                    Qy.Where(New TField("A", "Recibo_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
                    Qy.Where(New TField("A", "Recibo_Fecha"), OperadoresFiltros.Menor, New TValue(Param.FechaHasta.AddDays(1)))
                End If
                ' Param.Nombre supplies the set of client IDs for an IN filter, not a name
                ' pattern.
                Qy.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.En, New TConjunto(Param.Nombre))
            End If

            Qy.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(TTipoRecibo.Compra))
            Qy.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
            Qy.OrdenBy(New TField("A", "Recibo_Id"), TipoOrden.Descendente)

            If Qy.Open Then

                ' _Eof is True when no receipts match, yet the method still returns True with an
                ' empty table.
                _Eof = (Qy.RowCount <= 0)

                Clear()
                _Data.Tables.Add(Qy.Data)
                _MsgError = ""
                ' Resets the current-row columns so no receipt is selected after a list load.
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, Qy.MSG_Error, "List_Recibo_Para_Busqueda")
                _MsgError = Qy.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
