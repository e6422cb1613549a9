' Partial dispatch class whose methods all work from the current dispatch key in _Cols (Emp_Id,
' CEDI_Id, Suc_Id, Pedido_Id, SubPedido_Id) and run on _Transaccion.Conexion, so the key must be
' set before any call. Aplicar checks the electronic-invoice service when the branch needs it,
' applies the sub-order through a stored procedure, keeps the returned rows in _Data and sends or
' queues each "NC" row. Consultar_Articulo_En_Despacho reads one audited detail line into a
' record. ListaXFechas replaces _Data with a date-filtered list. NoDespachar delegates after
' ListKey. Failures are logged through MENSAJES and mostly copied into _MsgError.
Partial Public Class TDespacho
    Inherits AccesoTablas.TManagerTable

    ''' <summary>
    ''' Returns True when the procedure ran, even if some rows later fell back to contingency. It
    ''' returns False on any failure, and only the ValidaEstado path leaves _MsgError unset here.
    ''' pSubDocNC is passed to the procedure as its seventh argument.
    ''' </summary>
    Public Function Aplicar(pSubDocNC As Integer) As Boolean
        Try

            Dim _Param As AccesoTablas.TRegParamSucursal = Nothing
            ' Company parameters are loaded by Emp_Id and branch parameters by Emp_Id plus
            ' CEDI_Id, not Suc_Id. A failed load of either throws, and the outer Catch turns that
            ' into False before anything is written.
            Dim oParam As New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
            _ParamEmpresa = New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)
            If _ParamEmpresa.Load(_Cols.Emp_Id) = False Then Throw New Exception(_ParamEmpresa.MSG_Error)
            If oParam.Load(_Cols.Emp_Id, _Cols.CEDI_Id) Then

                _Param = oParam.Param

            Else
                Throw New Exception(oParam.MSG_Error)
            End If

            ' When the branch generates electronic documents, three checks run in order before the
            ' procedure: the WCF connection, a Beat call and Existe_Receptor. Any failure throws,
            ' so the dispatch is never applied while the service or the customer's tax data is
            ' unavailable.
            If _Param.Sucursal_Genera_FE Then
                If WCFConexion() = False Then
                    Throw New Exception("No se pudo conectar con Factura Electrónica. " & _MsgError)
                End If


                'Realizar beat
                Try
                    If _feClient.Beat = False Then
                        Throw New Exception("No se ha podido tener validar la comunicación ")
                    End If


                Catch ex As Exception
                    ' Only a message containing this text is reported as a bad URL. Every other
                    ' error, including the Beat=False exception thrown just above, is replaced by
                    ' the generic text, so the original message does not reach _MsgError.
                    If ex.Message.Contains("incorrect address or SOAP action") Then
                        Throw New Exception("Controlado: La URL parametrizada para la interfaz de factura electrónica es incorrecta.")
                    Else

                        Throw New Exception("Error al hacer beat con WS F.E")
                    End If


                End Try


                If Existe_Receptor() = False Then

                    Throw New Exception("Ocurrió el siguiente error al validar los datos tributarios del cliente de la sucursal: " + _MsgError)

                End If

            End If


            ' The state check runs after the service checks and before the procedure. A False
            ' result returns without sending anything.
            If Me.ValidaEstado() = False Then
                Return False
            End If

            Dim _Guid As String
            ' NewGuid.ToString gives 36 characters such as "3f2a9c1e-77b0-…". Substring(1, 8)
            ' takes the characters at indexes 1 to 8, so that example gives "f2a9c1e-": seven hex
            ' digits plus the first hyphen. That value is passed as the last argument.
            _Guid = System.Guid.NewGuid.ToString.Substring(1, 8)

            Dim _SpName As New AccesoDatos.TStoreProcedure(Me._Transaccion.Conexion)
            _SpName.SpName = "INV_Despacho_SubPed_Aplicar"

            ' ResultData asks the procedure for a result set. Its Data becomes the table stored in
            ' _Data below.
            _SpName.ResultData = True
            _SpName.Param(New AccesoDatos.TValue(_Cols.Emp_Id), AccesoDatos.TTipoParamSP.Input)

            _SpName.Param(New AccesoDatos.TValue(_Cols.CEDI_Id), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(_Cols.Suc_Id), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(_Cols.Pedido_Id), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(_Cols.SubPedido_Id), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(_Cols.Usuario_Aplica), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(pSubDocNC), AccesoDatos.TTipoParamSP.Input)
            _SpName.Param(New AccesoDatos.TValue(_Guid), AccesoDatos.TTipoParamSP.Input)

            ' On failure the message is logged and copied to _MsgError, and the method returns
            ' before _Data is cleared, so the previous contents stay.
            If _SpName.Execute = False Then

                MENSAJES.Metodos.Save_Msg(Me, _SpName.MSG_Error, "Aplicar")
                _MsgError = _SpName.MSG_Error
                Return False
            End If

            ' _Data is emptied so that the procedure's result is its only table. The loop below
            ' reads Tables(0) and depends on this.
            _Data.Tables.Clear()
            _SpName.Data.TableName = "Devoluciones"
            _Data.Tables.Add(_SpName.Data)


            ' Rows are processed only when the branch generates electronic documents. Otherwise
            ' the rows stay in _Data and the method returns True.
            If _Param.Sucursal_Genera_FE Then
                For Each row As DataRow In _Data.Tables(0).Rows
                    Try

                        ' The TDevolucion object only carries the key values converted from the
                        ' row. Its Col fields feed the insertion call below.
                        Dim _Devolucion As New Facturacion.TDevolucion(Me._Transaccion.Conexion)
                        _Devolucion.Col.Emp_Id = CInt(row.Item("Emp_id"))
                        _Devolucion.Col.TipoDoc_id = CInt(row.Item("Tipodoc_id"))
                        _Devolucion.Col.Suc_Id = CInt(row.Item("Suc_id"))
                        _Devolucion.Col.Caja_Id = CInt(row.Item("Caja_id"))
                        _Devolucion.Col.Factura_Id = CLng(row.Item("Factura_id"))

                        ' Rows whose SubDoc_Tipo_Consecutivo is not "NC" are left untouched.
                        If CType(row.Item("SubDoc_Tipo_Consecutivo"), String) = "NC" Then
                            _Factura_Electronica = New FacturacionElectronica.TFacturaElectronica(Me._Transaccion.Conexion)
                            ' Factura_Id is read as Long and then narrowed with CInt. A value
                            ' above Int32.MaxValue throws OverflowException, which the row Catch
                            ' handles by queuing the row and marking it as contingency.
                            Dim resultado As FacturacionElectronica.WCF_FE.FacturaElectronicaResultado = _Factura_Electronica.Inserta_Factura_Electronica(_Devolucion.Col.Emp_Id, CInt(_Devolucion.Col.TipoDoc_id), _Devolucion.Col.Suc_Id, _Devolucion.Col.Caja_Id, CInt(_Devolucion.Col.Factura_Id), "FACTCEDI")
                            ' There are three outcomes. A result with an empty MSG_Error updates
                            ' the invoice with that result. A result carrying an error, or no
                            ' result at all, queues the row with Insertar_Cola_FE and then marks
                            ' the invoice as contingency.
                            If IsNothing(resultado) = False Then
                                If _Factura_Electronica.MSG_Error = "" Then

                                    ' The key values are read again from the row rather than from
                                    ' _Devolucion. They match the values sent, and Factura_Id is
                                    ' again narrowed with CInt.
                                    Actualiza_Factura(CInt(row.Item("Emp_id")), CInt(row.Item("TipoDoc_id")), CInt(row.Item("Suc_id")), CInt(row.Item("Caja_id")), CInt(row.Item("Factura_id")), resultado)
                                Else
                                    Insertar_Cola_FE(row)

                                    'Actualiza el estado de la factura electrónica en la factura a CN (Contingencia)
                                    Actualiza_Factura_Contingencia(row)

                                End If
                            Else
                                Insertar_Cola_FE(row)
                                'Actualiza el estado de la factura electrónica en la factura a CN (Contingencia)
                                Actualiza_Factura_Contingencia(row)

                            End If

                        End If

                    Catch ex As Exception
                        ' If building or sending a note throws, the row is queued and marked as
                        ' contingency and the loop moves on, so one failing note does not stop the rest.
                        MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
                        Insertar_Cola_FE(row)
                        'Actualiza el estado de la factura electrónica en la factura a CN (Contingencia)
                        Actualiza_Factura_Contingencia(row)
                    End Try

                Next
                ' Row-level failures are only logged and queued, so the caller gets True whatever
                ' happened to each note.
                Return True
            End If


            Return True


        Catch ex As Exception

            ' Any exception raised outside the row loop ends here: parameter loading, service
            ' checks, ValidaEstado or procedure setup. It is logged, copied to _MsgError and
            ' reported as False.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing in three cases: no matching line, a failed query, or an exception. The
    ''' caller cannot tell these apart, only the last two are logged, and _MsgError is never set.
    ''' </summary>
    Public Function Consultar_Articulo_En_Despacho(pArticulo_Id As String) As AccesoTablas.TRegDespachoDetalle
        Dim _Reg As AccesoTablas.TRegDespachoDetalle = Nothing

        Try

            Dim _Qr As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            _Qr.Selected(New AccesoDatos.TField("B", "Articulo_Nombre"))
            _Qr.Selected(New AccesoDatos.TField("B", "Articulo_Aplica_Lote"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Fecha"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Bulto"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Cantidad_Pedida"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Cantidad_Auditada"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Costo_Bruto_Ped"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Descuento_Ped"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Impuesto_Ped"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Costo_Neto_Ped"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Precio_Ped"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Costo_Bruto_Desp"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Descuento_Desp"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Impuesto_Desp"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Costo_Neto_Desp"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Precio_Desp"))
            _Qr.Selected(New AccesoDatos.TField("A", "Detalle_Estado"))


            ' The two tables are joined through the Where conditions on Emp_Id and Articulo_Id
            ' further down, not through a TJoin.
            _Qr.From(New AccesoDatos.TFrom("Inv_Despacho_Detalle", "A", True))
            _Qr.From(New AccesoDatos.TFrom("Articulo_Info", "B", True))


            _Qr.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Emp_Id))
            _Qr.Where(New AccesoDatos.TField("A", "Cedi_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.CEDI_Id))
            _Qr.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Suc_Id))
            _Qr.Where(New AccesoDatos.TField("A", "Pedido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.Pedido_Id))
            _Qr.Where(New AccesoDatos.TField("A", "SubPedido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(_Cols.SubPedido_Id))

            _Qr.Where(New AccesoDatos.TField("A", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pArticulo_Id))
            ' Only lines with an audited quantity above zero match, so an article that is ordered
            ' but not audited returns Nothing.
            _Qr.Where(New AccesoDatos.TField("A", "Detalle_Cantidad_Auditada"), AccesoDatos.OperadoresFiltros.Mayor, New AccesoDatos.TValue(0))

            _Qr.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            _Qr.Where(New AccesoDatos.TField("B", "Articulo_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Articulo_Id"))


            If _Qr.Open() Then

                ' Only the first row is read. If several detail lines match, the others are
                ' ignored.
                If _Qr.RowCount > 0 Then

                    _Reg = New AccesoTablas.TRegDespachoDetalle

                    _Reg.Emp_Id = _Cols.Emp_Id
                    _Reg.Suc_Id = _Cols.Suc_Id
                    _Reg.Cedi_Id = _Cols.CEDI_Id
                    ' Pedido_Id and SubPedido_Id are converted from _Cols with CInt.
                    _Reg.Pedido_Id = CInt(_Cols.Pedido_Id)
                    _Reg.SubPedido_Id = CInt(_Cols.SubPedido_Id)

                    _Reg.Articulo_Id = pArticulo_Id
                    ' These conversions throw on a DBNull column. The exception is caught below
                    ' and the method returns Nothing, not a half-filled record.
                    _Reg.Articulo_Nombre = CStr(_Qr.Data.Rows(0).Item("Articulo_Nombre"))
                    _Reg.Aplica_Lote = CBool(_Qr.Data.Rows(0).Item("Articulo_Aplica_Lote"))
                    _Reg.Fecha = CDate(_Qr.Data.Rows(0).Item("Detalle_Fecha"))
                    _Reg.Bulto = CDbl(_Qr.Data.Rows(0).Item("Detalle_Bulto"))
                    _Reg.Cantidad_Pedida = CDbl(_Qr.Data.Rows(0).Item("Detalle_Cantidad_Pedida"))
                    _Reg.Cantidad_Auditada = CDbl(_Qr.Data.Rows(0).Item("Detalle_Cantidad_Auditada"))
                    _Reg.Costo_Bruto_Ped = CDbl(_Qr.Data.Rows(0).Item("Detalle_Costo_Bruto_Ped"))
                    _Reg.Descuento_Ped = CDbl(_Qr.Data.Rows(0).Item("Detalle_Descuento_Ped"))
                    _Reg.Impuesto_Ped = CDbl(_Qr.Data.Rows(0).Item("Detalle_Impuesto_Ped"))
                    _Reg.Costo_Neto_Ped = CDbl(_Qr.Data.Rows(0).Item("Detalle_Costo_Neto_Ped"))
                    _Reg.Precio_Ped = CDbl(_Qr.Data.Rows(0).Item("Detalle_Precio_Ped"))
                    _Reg.Costo_Bruto_Desp = CDbl(_Qr.Data.Rows(0).Item("Detalle_Costo_Bruto_Desp"))
                    _Reg.Descuento_Desp = CDbl(_Qr.Data.Rows(0).Item("Detalle_Descuento_Desp"))
                    _Reg.Impuesto_Desp = CDbl(_Qr.Data.Rows(0).Item("Detalle_Impuesto_Desp"))
                    _Reg.Costo_Neto_Desp = CDbl(_Qr.Data.Rows(0).Item("Detalle_Costo_Neto_Desp"))
                    _Reg.Precio_Desp = CDbl(_Qr.Data.Rows(0).Item("Detalle_Precio_Desp"))
                    _Reg.Estado = CStr(_Qr.Data.Rows(0).Item("Detalle_Estado"))


                End If

            Else
                MENSAJES.Metodos.Save_Msg(Me, _Qr.MSG_Error, "Consultar_Articulo_En_Despacho")
                Return _Reg
            End If

            Return _Reg
        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return _Reg

        End Try
    End Function

    ''' <summary>
    ''' Se busca los despachos dentro de los rangos de fechas
    ''' </summary>
    ''' <param name="pFecha_Inicial"></param>
    ''' <param name="pFecha_Final"></param>
    ''' <returns></returns>
    Public Function ListaXFechas(pFecha_Inicial As Date, pFecha_Final As Date, Optional pCadena_Id As Integer = 0) As Boolean
        Try


            Dim _Qr As New AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' This left join on the five key columns, combined with the C.Boleta_Id null filter
            ' below, keeps only dispatches that have no matching row in the history table.
            Dim _BuscaBoleta As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Boleta_Cedi_Encabezado_Hist", "C", True)
            _BuscaBoleta.Where(New AccesoDatos.TField("C", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            _BuscaBoleta.Where(New AccesoDatos.TField("C", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Suc_Id"))
            _BuscaBoleta.Where(New AccesoDatos.TField("C", "Cedi_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Cedi_Id"))
            _BuscaBoleta.Where(New AccesoDatos.TField("C", "Pedido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Pedido_Id"))
            _BuscaBoleta.Where(New AccesoDatos.TField("C", "Subpedido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Subpedido_Id"))

            ' The Estado <> 'EL' test sits inside the join condition, so rows with that state
            ' simply fail to join. The dispatch itself is not excluded. This join does not compare
            ' SubPedido_Id.
            Dim _BuscarEL As New AccesoDatos.TJoin(AccesoDatos.TTipoJoin.Left, "Sugerido_Monitor_Distribucion", "D", True)
            _BuscarEL.Where(New AccesoDatos.TField("D", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            _BuscarEL.Where(New AccesoDatos.TField("D", "Cedi_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Cedi_Id"))
            _BuscarEL.Where(New AccesoDatos.TField("D", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Suc_Id"))
            _BuscarEL.Where(New AccesoDatos.TField("D", "Pedido_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Pedido_Id"))
            _BuscarEL.Where(New AccesoDatos.TField("D", "Estado"), AccesoDatos.OperadoresFiltros.Diferente, New AccesoDatos.TConjunto("'EL'"))

            _Qr.Selected(New AccesoDatos.TField("A", "Pedido_Id", "Pedido"))
            _Qr.Selected(New AccesoDatos.TField("A", "SubPedido_Id", "Subpedido"))
            _Qr.Selected(New AccesoDatos.TField("A", "Guia_Id", "Guía"))
            ' The Cedi column concatenates A.Cedi_Id and B.Suc_Nombre with " - ". For example, 5
            ' and a branch name give "5 - name". B is the Sucursal row whose Suc_Id equals the
            ' dispatch's CEDI_Id.
            _Qr.Selected(New AccesoDatos.TConcat("A", "Cedi_Id", "B", "Suc_Nombre", "Cedi", " - "))
            _Qr.Selected(New AccesoDatos.TField("A", "Desp_Despachado_Lineas", "Líneas"))
            _Qr.Selected(New AccesoDatos.TField("A", "Desp_Despachado_Cantidad", "Cantidad"))
            _Qr.Selected(New AccesoDatos.TDateTOString(New AccesoDatos.TField("A", "Desp_Fecha_Transporte"), AccesoDatos.FormatoFechas.YYYYMMdd, "Fecha"))
            _Qr.Selected(New AccesoDatos.TField("A", "Desp_Comentario", "Desp_Comentario"))
            _Qr.Selected(New AccesoDatos.TField("A", "Prov_Distribuye", "Prov_Distribuye"))

            _Qr.From(New AccesoDatos.TFrom("Inv_Despacho_Encabezado", "A", True))
            _Qr.From(_BuscaBoleta)
            _Qr.From(_BuscarEL)
            _Qr.From(New AccesoDatos.TFrom("Sucursal", "B", True))


            _Qr.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Emp_Id))
            _Qr.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(Me._Cols.Suc_Id))
            ' Only dispatches in these four states and of the Normal type are listed.
            _Qr.Where(New AccesoDatos.TField("A", "Desp_Estado"), AccesoDatos.OperadoresFiltros.En, New AccesoDatos.TConjunto("'AP','RU','EN','PD'"))
            _Qr.Where(New AccesoDatos.TField("A", "Desp_Tipo"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(AccesoTablas.Tipo_Pedido.Normal))
            _Qr.Where(New AccesoDatos.TField("C", "Boleta_Id"), AccesoDatos.OperadoresFiltros.Es_Nulo, Nothing)
            _Qr.Where(New AccesoDatos.TField("A", "Desp_Fecha_Transporte"), AccesoDatos.OperadoresFiltros.MayorOIgual, New AccesoDatos.TValue(pFecha_Inicial))
            _Qr.Where(New AccesoDatos.TField("A", "Desp_Fecha_Transporte"), AccesoDatos.OperadoresFiltros.MenorOIgual, New AccesoDatos.TValue(pFecha_Final))

            _Qr.Where(New AccesoDatos.TField("B", "Emp_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "Emp_Id"))
            _Qr.Where(New AccesoDatos.TField("B", "Suc_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TField("A", "CEDI_Id"))

            ' These two alternatives accept a dispatch with no joined D row, which gives null, or
            ' with a D row whose Boleta_id_Suc_Entrada is 0.
            _Qr.WhereOR(New AccesoDatos.TField("D", "Boleta_id_Suc_Entrada"), AccesoDatos.OperadoresFiltros.Es_Nulo, Nothing)
            _Qr.WhereOR(New AccesoDatos.TField("D", "Boleta_id_Suc_Entrada"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(0))

            ' The default of 0 means no chain filter. Any other value restricts the list to B rows
            ' with that Cadena_Id.
            If pCadena_Id <> 0 Then
                _Qr.Where(New AccesoDatos.TField("B", "Cadena_Id"), AccesoDatos.OperadoresFiltros.Igual, New AccesoDatos.TValue(pCadena_Id))
            End If

            _Qr.OrdenBy("A", "Desp_Fecha_Transporte", AccesoDatos.TipoOrden.Ascendente)

            If _Qr.Open() Then

                ' Clear runs only after a successful query, so a failed query leaves the earlier
                ' _Data in place.
                Clear()

                Me._Data.Tables.Add(_Qr.Data)
                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Qr.MSG_Error, "ListaXFechas")
                _MsgError = _Qr.MSG_Error
                Return False
            End If


        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' NoDespacharDocumento runs only when ListKey returns True. Otherwise the method returns False
    ''' without setting _MsgError. Exceptions are logged and also give False.
    ''' </summary>
    Public Function NoDespachar(pUsuario_id As Integer) As Boolean
        Dim _Result As Boolean = False
        Try

            If Me.ListKey() Then
                _Result = NoDespacharDocumento(pUsuario_id)
            End If

            Return _Result
        Catch ex As Exception

            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            Return _Result

        End Try
    End Function
End Class
