' Reads and seeds branch counters, loads the detail of a pre-sale and its related tables into the
' shared _Data set, and closes a pre-sale against a ticket. Every method runs its SQL on the
' connection of _Transaccion. On failure each one logs through MENSAJES.Save_Msg, sets _MsgError,
' and returns a flag or sentinel instead of throwing. The two union loaders build one query for
' detail lines with serials and one for lines without, union them, call Clear, and then add the
' Detalle table followed by each extra table whose Cargar_* loader reports True.
' Act_Estado_Preventa is the only method here that begins, commits and rolls back a transaction
' itself, and it reads company, branch, cash register, ticket id and ticket date from _Cols, so
' those must be set before it is called.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports Welvavex.Parametros

Partial Public Class TPreventa
    Inherits TManagerTable

    ''' <summary>
    ''' Returns the stored Valor for the key, company and branch as it is, and nothing here
    ''' increments it. When no row exists, it seeds one with Valor 1 and returns 1, so the first
    ''' call for a new key yields 1. It returns 0 when the seed insert fails and -1 when the query
    ''' cannot open or an exception occurs, so callers must tell these apart from a real counter
    ''' value.
    ''' </summary>
    Public Function ContadorSucursal_Siguiente(ByVal pEmpresa As Integer, ByVal pSucursal As Integer, ByVal pLlave As String) As Integer
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)

            ' The three filters together pick one counter row, and if several rows match, only the
            ' first is used.
            _sql.Selected(New TField("A", "Valor"))
            _sql.From(New TFrom("Contador_Sucursal", "A", True))
            _sql.Where(New TField("A", "Nombre"), OperadoresFiltros.Igual, New TValue(pLlave))
            _sql.Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(pSucursal))
            _sql.Where(New TField("A", "Emp_id"), OperadoresFiltros.Igual, New TValue(pEmpresa))

            If _sql.Open Then
                If _sql.RowCount > 0 Then
                    _Eof = False
                    ' The Object in Item is converted to Integer by the return type, so a null
                    ' Valor throws and ends in the Catch with -1.
                    Return _sql.Data.Rows(0).Item("Valor")
                Else
                    ' The seed row uses the company and branch passed in, not those in _Cols.
                    Dim _Ins As New TInsert(_Transaccion.Conexion)

                    _Ins.Table = "Contador_Sucursal"
                    _Ins.Into("Nombre", New TValue(pLlave))
                    _Ins.Into("Suc_id", New TValue(pSucursal))
                    _Ins.Into("Emp_id", New TValue(pEmpresa))
                    _Ins.Into("Valor", New TValue(1))

                    If _Ins.Execute() Then
                        Return 1
                    Else
                        ' The generated SQL is appended after the error text for diagnosis, and
                        ' this path sets only _MsgError without calling Save_Msg.
                        _MsgError = "Insert ContadorSucursal_Siguiente " & _Ins.MSG_Error & _Ins.SQL
                        Return 0
                    End If
                End If
            Else
                MENSAJES.Save_Msg(Me, _sql.MSG_Error, "ContadorSucursal_Siguiente")
                _MsgError = _sql.MSG_Error
                Return -1
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ContadorSucursal_Siguiente")
            _MsgError = ex.Message
            Return -1
        End Try
    End Function

    ''' <summary>
    ''' Writes pValor as the new Valor for the key without reading the current value, so the caller
    ''' supplies the full new value. Company and branch come from _Cols rather than from parameters,
    ''' so _Cols.Emp_Id and _Cols.Suc_Id must match the pair given to ContadorSucursal_Siguiente for
    ''' both methods to touch the same row.
    ''' </summary>
    Private Function ContadorSucursal_Actualizar(ByVal pValor As Integer, ByVal pLlave As String) As Boolean
        Try
            Dim _upd As New TUpdate(_Transaccion.Conexion)

            _upd.Table = "Contador_Sucursal"

            _upd.SetValue("Valor", New TValue(pValor))

            ' The fields carry no alias because the update targets the single table set above.
            _upd.Where(New TField("Nombre"), OperadoresFiltros.Igual, New TValue(pLlave))
            _upd.Where(New TField("Emp_id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _upd.Where(New TField("Suc_id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If _upd.Execute() Then
                Return True
            Else
                _MsgError = _upd.MSG_Error
                MENSAJES.Save_Msg(Me, _upd.MSG_Error, "ContadorSucursal_Actualizar")
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "ContadorSucursal_Actualizar")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the detail lines for invoicing into _Data through List_DetailFacturar_GenerarQuery,
    ''' which receives an exchange factor. It returns True only when the union yields rows. A False
    ''' result with an empty _MsgError means there were no rows, and with a message it means an
    ''' error.
    ''' </summary>
    Public Function Carga_Detalle_Preventa_Facturar() As Boolean
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            Dim _sql2 As New TQuery(_Transaccion.Conexion)
            Dim _union As New TUnion(_Transaccion.Conexion)
            Dim _dtImpuesto As DataTable = Nothing
            Dim _dtGasto As DataTable = Nothing
            Dim _dtDesceuntos As DataTable = Nothing
            Dim _dtDescuentosNotas As DataTable = Nothing
            Dim _dtSeries As DataTable = Nothing
            Dim _dtObservaciones As DataTable = Nothing
            Dim _dtServicios As DataTable = Nothing
            Dim _dtServiciosImp As DataTable = Nothing
            Dim _dtPendienteEntrega As DataTable
            Dim _dtEncuesta As DataTable = Nothing
            Dim _dtPromociones As DataTable = Nothing
            Dim _dtAseguradora As DataTable = Nothing
            Dim _dtDesceuntosLab As DataTable = Nothing
            Dim _dtCupones As DataTable = Nothing
            Dim _dtEncabezado As DataTable = Nothing
            Dim _dtConvenio As DataTable = Nothing

            'Cálculo del factor de cambio para precio.
            Dim _TipoCambio As Double = 1
            ' The factor starts at 1 and is replaced by Moneda_Cambio of the first entry from
            ' List_NoLocal for the company. For example, an entry of 8.5 passes 8.5 to the query
            ' builder, while no entries, Nothing, or any exception here leaves 1 and loading
            ' continues.
            Try
                Dim _mcambio As New TMonedaCambio(Me._Transaccion.Conexion)
                Dim _a = _mcambio.List_NoLocal(Me._Cols.Emp_Id)
                If Not IsNothing(_a) Then
                    If _a.Count > 0 Then
                        _TipoCambio = _a(0).Moneda_Cambio
                    End If
                End If


            Catch ex As Exception

            End Try


            'Factura_Detalle
            Me.List_DetailFacturar_GenerarQuery(_sql, _TipoCambio)

            ' This half keeps only lines flagged as having serials, and the second half keeps the
            ' rest, so together they cover every detail line once.
            _sql.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

            'Factura_Detalle_Sin_Serie
            Me.List_DetailFacturar_GenerarQuery(_sql2, _TipoCambio)

            _sql2.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))

            _sql2.OrdenBy(New TField("A", "Detalle_Id"), TipoOrden.Ascendente)

            ' Both halves come from the same builder with the same factor, which keeps their
            ' column lists aligned as a SQL union requires.
            _union.AddSql(_sql)
            _union.AddSql(_sql2)

            If _union.Open Then
                If _union.RowCount > 0 Then
                    ' Inside this branch RowCount is positive, so _Eof is always set False here.
                    _Eof = _union.RowCount <= 0

                    ' Clear is called only after the union opened, so a failed load never reaches
                    ' it.
                    Clear()

                    ' A DataSet throws on a second table with the same name, so a Detalle table
                    ' left in _Data would make this Add fail and the Catch return False.
                    _union.Data.TableName = "Detalle"
                    _Data.Tables.Add(_union.Data)

                    ' Each Cargar_* fills the variable passed to it and returns a flag, and only
                    ' tables whose loader reports True are added, so consumers must check that a
                    ' table is present before reading it.
                    If Me.Cargar_Impuestos(_dtImpuesto) Then
                        _Data.Tables.Add(_dtImpuesto)
                    End If

                    If Me.Cargar_Gasto(_dtGasto) Then
                        _Data.Tables.Add(_dtGasto)
                    End If
                    If Me.Cargar_Encabezado(_dtEncabezado) Then
                        _Data.Tables.Add(_dtEncabezado)
                    End If

                    If Me.Cargar_Descuentos(_dtDesceuntos) Then
                        _Data.Tables.Add(_dtDesceuntos)
                    End If

                    If Me.Cargar_Descuento_Notas(_dtDescuentosNotas) Then
                        _Data.Tables.Add(_dtDescuentosNotas)
                    End If

                    If Me.Cargar_Promociones(_dtPromociones) Then
                        _Data.Tables.Add(_dtPromociones)
                    End If

                    ' True is passed here, while List_Detail passes the company parameter
                    ' CargarGarantiasVencidas instead.
                    If Me.Cargar_Series(_dtSeries, True) Then
                        _Data.Tables.Add(_dtSeries)
                    End If

                    If Me.Cargar_Observaciones(_dtObservaciones) Then
                        _Data.Tables.Add(_dtObservaciones)
                    End If

                    If Me.Cargar_Servicio(_dtServicios) Then
                        _Data.Tables.Add(_dtServicios)
                    End If

                    If Me.Cargar_Servicio_Impuesto(_dtServiciosImp) Then
                        _Data.Tables.Add(_dtServiciosImp)
                    End If

                    If Me.Cargar_Pendiente_Entrega(_dtPendienteEntrega) Then
                        _Data.Tables.Add(_dtPendienteEntrega)
                    End If

                    If Me.Cargar_Encuesta(_dtEncuesta) Then
                        _Data.Tables.Add(_dtEncuesta)
                    End If

                    If Me.Cargar_Convenio(_dtConvenio) Then
                        _Data.Tables.Add(_dtConvenio)
                    End If

                    If Me.Cargar_Aseguradora(_dtAseguradora) Then
                        _Data.Tables.Add(_dtAseguradora)
                    End If

                    If Me.Cargar_Descuentos_Laboratorio(_dtDesceuntosLab) Then
                        _Data.Tables.Add(_dtDesceuntosLab)
                    End If

                    If Me.Cargar_Cupones_Descuentos(_dtCupones) Then
                        _Data.Tables.Add(_dtCupones)
                    End If

                    _MsgError = ""
                    ' Runs after every Cargar_* call, so any loader that reads _Cols sees the
                    ' values set before this point.
                    Me._Cols.Initialize()
                    Return True
                Else
                    ' An empty result still clears _Data and leaves _MsgError empty, which is how
                    ' callers tell no rows from a failure.
                    _Eof = True
                    Clear()
                    _MsgError = ""
                    Return False
                End If
            Else
                ' The failure is logged under the tag List_Detail, so log entries from both union
                ' loaders share that tag.
                MENSAJES.Save_Msg(Me, _union.MSG_Error, "List_Detail")
                _MsgError = _union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Follows the same union and load sequence as Carga_Detalle_Preventa_Facturar, but it builds
    ''' both halves with List_Detail_GenerarQuery over PV_Preventa_Detalle and Articulo_Info, uses
    ''' no exchange factor, and does not load observations. A failure to open the union is thrown so
    ''' that the single Catch logs it and returns False.
    ''' </summary>
    Public Function List_Detail() As Boolean
        Try
            Dim _sql As New TQuery(_Transaccion.Conexion)
            Dim _sql2 As New TQuery(_Transaccion.Conexion)
            Dim _union As New TUnion(_Transaccion.Conexion)
            Dim _exists As New TExists(_Transaccion.Conexion)
            Dim _dtImpuesto As DataTable = Nothing
            Dim _dtGasto As DataTable = Nothing
            Dim _dtDesceuntos As DataTable = Nothing
            Dim _dtDescuentosNotas As DataTable = Nothing
            Dim _dtSeries As DataTable = Nothing
            Dim _dtServicios As DataTable = Nothing
            Dim _dtServiciosImp As DataTable = Nothing
            Dim _dtPendienteEntrega As DataTable
            Dim _dtEncuesta As DataTable = Nothing
            Dim _dtPromociones As DataTable = Nothing
            Dim _dtAseguradora As DataTable = Nothing
            Dim _dtDesceuntosLab As DataTable = Nothing
            Dim _dtCupones As DataTable = Nothing
            Dim _dtEncabezado As DataTable = Nothing
            Dim _dtConvenio As DataTable = Nothing

            'Preventa_Detalle
            Me.List_Detail_GenerarQuery(_sql, "PV_Preventa_Detalle", "Articulo_Info")

            _sql.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

            Dim oPar As New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)

            ' When the company parameters load and CargarGarantiasVencidas is False, serialized
            ' lines are kept only if PV_Preventa_Detalle_Serie has at least one row with the same
            ' company, document type, branch, pre-sale and article. When Load fails, no such
            ' filter is added.
            If oPar.Load(Me._Cols.Emp_Id) Then
                If Not oPar.Param.CargarGarantiasVencidas Then
                    _exists.From(New TFrom("PV_Preventa_Detalle_Serie", "E", True))
                    _exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    _exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                    _exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                    _exists.Where(New TField("E", "Preventa_id"), OperadoresFiltros.Igual, New TField("A", "Preventa_id"))
                    _exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))

                    ' The correlated check is attached to the serialized half only, and the half
                    ' without serials is never filtered by it.
                    _sql.AndExits(_exists)
                End If
            End If


            'Preventa_Detalle_Sin_Serie
            Me.List_Detail_GenerarQuery(_sql2, "PV_Preventa_Detalle", "Articulo_Info")

            _sql2.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))

            _sql2.OrdenBy(New TField("A", "Detalle_Id"), TipoOrden.Ascendente)

            _union.AddSql(_sql)
            _union.AddSql(_sql2)

            If _union.Open Then
                If _union.RowCount > 0 Then
                    _Eof = _union.RowCount <= 0

                    Clear()

                    _union.Data.TableName = "Detalle"
                    _Data.Tables.Add(_union.Data)

                    If Me.Cargar_Impuestos(_dtImpuesto) Then
                        _Data.Tables.Add(_dtImpuesto)
                    End If

                    If Me.Cargar_Gasto(_dtGasto) Then
                        _Data.Tables.Add(_dtGasto)
                    End If
                    If Me.Cargar_Encabezado(_dtEncabezado) Then
                        _Data.Tables.Add(_dtEncabezado)
                    End If

                    If Me.Cargar_Descuentos(_dtDesceuntos) Then
                        _Data.Tables.Add(_dtDesceuntos)
                    End If

                    If Me.Cargar_Descuento_Notas(_dtDescuentosNotas) Then
                        _Data.Tables.Add(_dtDescuentosNotas)
                    End If

                    If Me.Cargar_Promociones(_dtPromociones) Then
                        _Data.Tables.Add(_dtPromociones)
                    End If

                    ' The same parameter drives Cargar_Series, so the serials table follows the
                    ' same rule as the detail filter above.
                    If Me.Cargar_Series(_dtSeries, oPar.Param.CargarGarantiasVencidas) Then
                        _Data.Tables.Add(_dtSeries)
                    End If

                    If Me.Cargar_Servicio(_dtServicios) Then
                        _Data.Tables.Add(_dtServicios)
                    End If

                    If Me.Cargar_Servicio_Impuesto(_dtServiciosImp) Then
                        _Data.Tables.Add(_dtServiciosImp)
                    End If

                    If Me.Cargar_Pendiente_Entrega(_dtPendienteEntrega) Then
                        _Data.Tables.Add(_dtPendienteEntrega)
                    End If

                    If Me.Cargar_Encuesta(_dtEncuesta) Then
                        _Data.Tables.Add(_dtEncuesta)
                    End If

                    If Me.Cargar_Convenio(_dtConvenio) Then
                        _Data.Tables.Add(_dtConvenio)
                    End If

                    If Me.Cargar_Aseguradora(_dtAseguradora) Then
                        _Data.Tables.Add(_dtAseguradora)
                    End If

                    If Me.Cargar_Descuentos_Laboratorio(_dtDesceuntosLab) Then
                        _Data.Tables.Add(_dtDesceuntosLab)
                    End If

                    If Me.Cargar_Cupones_Descuentos(_dtCupones) Then
                        _Data.Tables.Add(_dtCupones)
                    End If

                    _MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                Else
                    _Eof = True
                    Clear()
                    _MsgError = ""
                    Return False
                End If
            Else
                ' Throwing sends the error to the Catch, which logs it, stores the message and
                ' returns False.
                Throw New Exception(_union.MSG_Error)
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, "List_Detail")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Estado to 2 on the header of the pre-sale named by pPreven and stamps the cash
    ''' register, ticket id and ticket date from _Cols. When the company parameter is SI and the
    ''' prior state was neither 2 nor 3, it also queues one negative quantity per detail line in
    ''' Inv_Cola_Comprometido. The header update and the queued rows share one transaction, so any
    ''' failure rolls them all back.
    ''' </summary>
    Public Function Act_Estado_Preventa(ByVal pPreven As TRegFactura) As Boolean
        Try
            Me._AplicaComprometido = False

            Dim _oParametros As New Welvavex.Parametros.TParametrosEmpresa(Me._Transaccion.Conexion)

            ' Only the exact text SI turns queuing on, and under the default binary comparison a
            ' value such as si leaves it False.
            Me._AplicaComprometido = IIf(_oParametros.ParametroValor(Me._Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)


            ' The detail query below filters on _Cols.Preventa_Id, so it is taken from pPreven
            ' here.
            Me._Cols.Preventa_Id = pPreven.Factura_Id

            ' The state is read before the update sets Estado to 2, so the later test reflects the
            ' state this pre-sale had before this call.
            Dim _estado As Integer = Me.Consulta_Estado

            Me._Transaccion.BeginTransaction()

            Dim _updPreventa As New TUpdate(Me._Transaccion.Conexion)
            _updPreventa.Table = "PV_Preventa_Encabezado"

            'Cerrar estado de preventa en cada ticket.
            _updPreventa.SetValue("Estado", New TValue(2))
            _updPreventa.SetValue("Caja_Id", New TValue(Me._Cols.Caja_Id))
            _updPreventa.SetValue("Factura_Id", New TValue(Me._Cols.Factura_Id)) 'Codigo del ticket.
            _updPreventa.SetValue("Factura_Fecha", New TValue(Me._Cols.Factura_Fecha))

            ' Header keys come from pPreven while the detail query uses _Cols.Emp_Id and
            ' _Cols.Suc_Id, so both must name the same pre-sale.
            _updPreventa.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pPreven.Emp_Id))
            _updPreventa.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pPreven.Suc_Id))
            _updPreventa.Where(New TField("Preventa_Id"), OperadoresFiltros.Igual, New TValue(pPreven.Factura_Id))

            If _updPreventa.Execute Then
                ' For example, with queuing on and a prior state of 1, rows are queued, while a
                ' prior state of 2 or 3 skips queuing but still commits the header update.
                If Me._AplicaComprometido And (_estado <> 2 And Not _estado = 3) Then


                    'Colocar como comprometido
                    Dim Data = New TQuery(Me._Transaccion.Conexion)
                    Dim _cola As New TInsert(Me._Transaccion.Conexion)


                    ' Joining the detail to its header on company, document type, branch and
                    ' pre-sale supplies the Bodega_Id of the header for every line.
                    With Data
                        .Clear()
                        .Selected(New TField("A", "Articulo_Id"))
                        .Selected(New TField("B", "Bodega_Id"))
                        .Selected(New TField("A", "Detalle_Cantidad"))

                        .From(New TFrom("PV_preventa_Detalle", "A", True))
                        .From(New TFrom("Pv_Preventa_Encabezado", "B", True))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
                        .Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("B", "TipoDoc_id"))
                        .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
                        .Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TField("B", "Preventa_Id"))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                        .Where(New TField("A", "Suc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                        .Where(New TField("A", "Preventa_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Preventa_Id))

                        If .Open Then
                            For Each oRow As DataRow In .Data.Rows
                                ' The same insert object is reused, so Clear resets what the
                                ' previous row set before the columns are filled again.
                                _cola.Clear()
                                _cola.Table = "Inv_Cola_Comprometido"
                                _cola.Into("Emp_id", New TValue(Me._Cols.Emp_Id))
                                _cola.Into("Suc_id", New TValue(Me._Cols.Suc_Id))
                                _cola.Into("Bodega_id", New TValue(oRow("Bodega_Id")))
                                _cola.Into("Articulo_id", New TValue(oRow("Articulo_Id")))
                                _cola.Into("Cola_Fecha", New TValue(Now))

                                ' The quantity is negated, so a line of 3 units queues -3.
                                _cola.Into("Cola_Cantidad", New TValue(oRow("Detalle_Cantidad") * -1))

                                ' PRR is written when the document type of pPreven equals
                                ' TTipoDoc.Preventa, and PRF is written for any other type.
                                If pPreven.TipoDoc_id = TTipoDoc.Preventa Then
                                    _cola.Into("Documento_Tipo", New TValue("PRR"))
                                Else
                                    _cola.Into("Documento_Tipo", New TValue("PRF"))
                                End If

                                _cola.Into("Documento_id", New TValue(Me._Cols.Factura_Id))

                                ' Throwing reaches the Catch, which rolls back the header update
                                ' and any rows already queued in this loop.
                                If Not _cola.Execute Then
                                    Throw New Exception("Comprometido " & _cola.MSG_Error & " " & _cola.SQL)
                                End If
                            Next
                        Else
                            Throw New Exception("Comprometido " & .MSG_Error)
                        End If
                    End With
                End If
            Else
                ' If the header update fails, the queue step never runs and the transaction is
                ' rolled back before returning False.
                MENSAJES.Save_Msg(Me, _updPreventa.MSG_Error, "Act_Estado_Preventa")
                _MsgError = _updPreventa.MSG_Error
                Me._Transaccion.RollBack()
                Return False
            End If

            Me._Transaccion.Commit()

            Return True
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Me._Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the detail through List_Detail_GenerarQuery from Ticket_Detalle and Articulo, plus the
    ''' article's warranty time, and falls back to Factura_Detalle when the ticket has no lines.
    ''' Unlike the union loaders, it returns True even for zero rows and adds only the Detalle
    ''' table.
    ''' </summary>
    Public Function List_Solo_Detail() As Boolean
        Try
            Dim _sql As New TQuery(Me._Transaccion.Conexion)

            'DATOS GENERALES DEL ARTICULO
            Me.List_Detail_GenerarQuery(_sql, "Ticket_Detalle", "Articulo")

            _sql.Selected(New TField("B", "Articulo_Tiempo_Garantia"))

            If _sql.Open Then
                If _sql.RowCount = 0 Then
                    ' Clear empties the first query so the rebuild does not add to its select,
                    ' from and where parts.
                    _sql.Clear()

                    Me.List_Detail_GenerarQuery(_sql, "Factura_Detalle", "Articulo")

                    _sql.Selected(New TField("B", "Articulo_Tiempo_Garantia"))

                    If _sql.Open() Then
                        ' For example, when both Ticket_Detalle and Factura_Detalle return zero
                        ' rows, _Eof becomes True, an empty Detalle table is added, and the method
                        ' still returns True.
                        _Eof = _sql.RowCount <= 0

                        Clear()

                        _sql.Data.TableName = "Detalle"

                        _Data.Tables.Add(_sql.Data)
                        _MsgError = ""
                        Me._Cols.Initialize()
                        Return True
                    Else
                        MENSAJES.Save_Msg(Me, _sql.MSG_Error, "List_Solo_Detail")
                        _MsgError = _sql.MSG_Error
                        Return False
                    End If
                Else
                    ' Here the first query returned rows, so _Eof is False and the fallback query
                    ' is never built.
                    _Eof = _sql.RowCount <= 0

                    Clear()

                    _sql.Data.TableName = "Detalle"

                    _Data.Tables.Add(_sql.Data)
                    _MsgError = ""
                    Me._Cols.Initialize()
                    Return True
                End If
            Else
                MENSAJES.Save_Msg(Me, _sql.MSG_Error, "List_Solo_Detail")
                _MsgError = _sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
