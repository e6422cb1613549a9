' Stores and manages layaway sales. Insert takes the tables a caller has put in _Data and writes
' them in one transaction: the sale header, item lines, promotion, discount, tax and serial rows,
' the Apartado balance row, an optional receipt and, when the register's invoice and layaway
' warehouses differ, an inventory transfer. Most reads and updates filter on the five-part key
' held in _Cols (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id, Factura_Id), looking in the Ticket_ tables
' first and in the Factura_ tables when no ticket row exists. Anular sets the cancelled state,
' stamps the update date, marks the serials returned and moves the goods back out of the layaway
' warehouse. Reprint and cancellation both go through Consulta_Encabezado and Consulta_Detalle,
' which replace _Data and refill _RegFactura, so a caller must read any earlier _Data before
' calling them.
Option Explicit On

Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.Inventario
Imports WELVAVEX.Seguridad
Imports WELVAVEX.Inventario.Funciones
Imports WELVAVEX.Catalogos
Imports NReco.PdfGenerator
Imports WELVAVEX.AccesoDatos.Funciones


''' <summary>
''' A layaway here is a sale stored in the Ticket_ (or Factura_) header and detail tables with
''' TipoDoc_id APARTADO, plus one row in the Apartado table that carries its total, balance, paid
''' amount, due date and state. _Transaccion, _Data, _Eof and _MsgError and the Clear method used
''' below are inherited, not declared here. Failures are reported by returning False (or Nothing),
''' with the reason in _MsgError, rather than by throwing to the caller.
''' </summary>
Public Class TApartado
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' _Cols holds the five-part key that nearly every query and update filters on, plus the
    ''' layaway values that ListKey and Record_Load read back. Callers set the key before calling
    ''' ListKey, ReImprimir, Anular, Exists, Existe, Obtiene_Articulos and the despatch methods.
    ''' </summary>
    Private _Cols As TRegApartado
    ''' <summary>
    ''' _Recibo is built once in the constructor and used only by Insertar_Recibo. That method hands
    ''' it the whole _Data set, including the Recibo table whose presence triggers the call.
    ''' </summary>
    Private _Recibo As TRecibo
    ''' <summary>
    ''' _ParamSuc is loaded only inside Insertar_Movimiento_Inventario, and Crear_Tablas_Movimiento
    ''' reads the movement type from it, so that builder must run after the load.
    ''' </summary>
    Private _ParamSuc As Welvavex.Parametros.TParametrosSucursal
    ''' <summary>
    ''' _OperacionCaja is created with the connection in the constructor. Only its Col is passed on,
    ''' to _Recibo.OperacionCaja, just before the receipt is inserted.
    ''' </summary>
    Private _OperacionCaja As WELVAVEX.Facturacion.TOperacionCaja
    ''' <summary>
    ''' _RegFactura is the header record of the sale behind a layaway. Record_Load_Factura fills it
    ''' from whichever header table Consulta_Encabezado found, Consulta_Detalle puts the lines in
    ''' its Detalle DataSet, and ReImprimir adds the client, seller, user and balance details on
    ''' top.
    ''' </summary>
    Private _RegFactura As New WELVAVEX.AccesoTablas.TRegFactura
    Private _Caja As WELVAVEX.Catalogos.TCaja
    ''' <summary>
    ''' _RegCaja is the register record whose Bodega_Factura and Bodega_Apartado decide whether an
    ''' inventory transfer is needed. Both movement methods refresh it with a TCaja lookup on the
    ''' key in _Cols; when that lookup fails, the earlier value is kept.
    ''' </summary>
    Private _RegCaja As WELVAVEX.AccesoTablas.TRegCaja
    ''' <summary>
    ''' Sincronizacion, exposed as Sincroniza, changes how Insertar_Apartado fills the balance
    ''' columns. It starts False and must be set before Insert for it to have any effect.
    ''' </summary>
    Private Sincronizacion As Boolean = False


#Region "Constructor del Objeto"
    ''' <summary>
    ''' _Recibo and _OperacionCaja are built on the same pConexion that is passed to the base class.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New WELVAVEX.AccesoTablas.TRegApartado
        _Recibo = New TRecibo(pConexion, False)
        _OperacionCaja = New TOperacionCaja(pConexion)

    End Sub
#End Region

#Region "Propiedades del Objeto"

    ''' <summary>
    ''' Col exposes _Cols itself. A caller that replaces it must still supply a full key, because
    ''' the queries read the key fields straight from it.
    ''' </summary>
    Property Col() As WELVAVEX.AccesoTablas.TRegApartado
        Get
            Return _Cols
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegApartado)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' RegFactura is the output of ReImprimir and also the input that
    ''' Crear_Tablas_Movimiento_Anulacion reads through this property. When the warehouses differ,
    ''' Generar_Movimiento_Inventario_Anulacion refills it before reading it, so a value assigned
    ''' from outside is overwritten.
    ''' </summary>
    Property RegFactura() As WELVAVEX.AccesoTablas.TRegFactura
        Get
            Return _RegFactura
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegFactura)
            _RegFactura = Value
        End Set

    End Property

    ''' <summary>
    ''' Caja is only stored and returned here; the movement methods build their own TCaja instead of
    ''' using it.
    ''' </summary>
    Property Caja() As WELVAVEX.Catalogos.TCaja
        Get
            Return _Caja
        End Get
        Set(ByVal Value As WELVAVEX.Catalogos.TCaja)
            _Caja = Value
        End Set

    End Property

    ''' <summary>
    ''' Whatever a caller assigns here is replaced whenever a movement method's TCaja lookup
    ''' succeeds.
    ''' </summary>
    Property RegCaja() As WELVAVEX.AccesoTablas.TRegCaja
        Get
            Return _RegCaja
        End Get
        Set(ByVal Value As WELVAVEX.AccesoTablas.TRegCaja)
            _RegCaja = Value
        End Set

    End Property

    Property Sincroniza() As Boolean
        Get
            Return Sincronizacion
        End Get
        Set(ByVal Value As Boolean)
            Sincronizacion = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Insert expects _Data to hold the tables Encabezado, Detalle, Promocion, Descuento, Impuestos
    ''' and Apartado, each read without a Contains check; Serie and Recibo are optional. The steps
    ''' run in a fixed order inside one transaction. Any step that returns False throws its
    ''' _MsgError, so the catch logs it and rolls back everything written so far.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try

            ' The transaction opens before anything is read from _Data, so even a missing
            ' Encabezado table reaches the catch and its RollBack.
            _Transaccion.BeginTransaction()

            ' Only the first Encabezado row is used; a table with several rows still produces a
            ' single header.
            Dim regE As DataRow = _Data.Tables("Encabezado").Rows(0)


            ' The header insert and Insertar_Movimiento_Inventario use the key copied into _Cols
            ' here. The other inserts take their key columns from their own rows, so the incoming
            ' tables must agree with the header.
            _Cols.Emp_Id = CInt(regE("Emp_Id"))
            _Cols.TipoDoc_id = CInt(regE("TipoDoc_id"))
            _Cols.Suc_Id = CInt(regE("Suc_Id"))
            _Cols.Caja_Id = CInt(regE("Caja_Id"))



            ' With OnLine True the layaway is stamped with the current clock; otherwise the date
            ' captured in the header row is kept. Example: a sale captured offline at 09:15 and
            ' sent at 17:40 keeps 09:15 as Factura_Fecha, Detalle_Fecha and Apdo_Fecha, because
            ' all three read _Cols.Fecha.
            If CBool(regE("OnLine")) Then
                _Cols.Fecha = Now

            Else
                _Cols.Fecha = CDate(regE("Fecha"))

            End If


            ' The header goes first, then the lines and their promotion, discount and tax rows,
            ' then the Apartado balance row and the receipt; the inventory transfer and the serial
            ' rows come last. Each helper leaves its reason in _MsgError, and that reason becomes
            ' the message of the thrown exception.
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle_Promocion() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle_Descuento() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle_Impuestos() Then Throw New Exception(_MsgError)

            If Not Insertar_Apartado() Then Throw New Exception(_MsgError)

            If Not Insertar_Recibo() Then Throw New Exception(_MsgError)

            If Not Insertar_Movimiento_Inventario() Then Throw New Exception(_MsgError)

            If Not Insertar_Detalle_Serie() Then Throw New Exception(_MsgError)

            ' Commit happens only after every step has succeeded, so a call either stores the
            ' whole layaway or nothing of it.
            _Transaccion.Commit()
            Return True

        Catch ex As Exception

            ' Any exception ends here, including a missing table or column in _Data. It is logged,
            ' its message is kept for the caller, and the transaction is rolled back.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Modify updates only Apdo_Total and Apartado_Fec_Actualizacion, taking both from the first
    ''' row of _Data's Apartado table. It returns False both when the statement fails and when no
    ''' row matched, and in both cases appends the generated SQL to the message.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try

            Dim oQuery As New TUpdate(_Transaccion.Conexion)
            ' Only the first row of the Apartado table is read, and it must have Total and
            ' FechaActualizar columns.
            Dim oRow As DataRow = _Data.Tables("Apartado").Rows(0)

            oQuery.Table = "Apartado"

            ' FechaActualizar becomes the new stored update date, so the next Modify must carry a
            ' Fecha_Act later than this value to match the row.
            oQuery.SetValue("Apdo_Total", New TValue(oRow("Total")))
            oQuery.SetValue("Apartado_Fec_Actualizacion", New TValue(oRow("FechaActualizar")))

            ' The row must have a stored Apartado_Fec_Actualizacion strictly earlier than
            ' Fecha_Act. Example: stored 10:00 and Fecha_Act 10:05 updates; stored 10:05 or later
            ' affects 0 rows. Anular stamps Now into this column, so a Modify carrying an earlier
            ' Fecha_Act leaves a cancelled layaway untouched. The row is picked by the full key in
            ' _Cols together with this date guard.
            oQuery.Where(New TField("Apartado_Fec_Actualizacion"), OperadoresFiltros.MENOR, New TValue(_Cols.Fecha_Act))
            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))


            If oQuery.Execute Then
                ' Zero affected rows counts as failure. This is how the date guard shows up to the
                ' caller: a stale or already cancelled layaway gives False, with the SQL text in
                ' _MsgError.
                If oQuery.RowAfected > 0 Then
                    Return True
                Else
                    _MsgError = "Apartado " & oQuery.MSG_Error & oQuery.SQL
                    Return False
                End If
            Else
                _MsgError = "Apartado " & oQuery.MSG_Error & oQuery.SQL
                Return False

            End If

        Catch ex As Exception
            _MsgError = "Apartado " & ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Remove returns False unconditionally and writes no message, so layaways are never deleted
    ''' through this class; Anular and Anulacion change the state instead.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Return False

    End Function

    ''' <summary>
    ''' ListKey uses the key in _Cols, except that TipoDoc_id is fixed to APARTADO in every query.
    ''' It first reads Factura_Cliente from Ticket_Encabezado, then from Factura_Encabezado when no
    ''' ticket row exists. It then reads the Apartado row and copies its client, dates, state,
    ''' total, balance and paid amount into _Cols. It returns True only when both the header and the
    ''' Apartado row are found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)
            Dim row As DataRow
            oQuery.Selected(New TField("A", "Factura_Cliente"))
            oQuery.From(New TFrom("Ticket_Encabezado", "A", True))
            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' Tipo_Id 2 narrows the header lookup in both tables; a header with any other Tipo_Id
            ' is treated as not found.
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            oQuery.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(2))

            If oQuery.Open Then
                ' Finding no row in the ticket table is not an error; the same query is rebuilt
                ' against Factura_Encabezado. Only a failed Open is logged.
                If oQuery.RowCount = 0 Then
                    oQuery.Clear()
                    oQuery.Selected(New TField("A", "Factura_Cliente"))
                    oQuery.From(New TFrom("Factura_Encabezado", "A", True))
                    oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
                    oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                    oQuery.Where(New TField("A", "Tipo_Id"), OperadoresFiltros.Igual, New TValue(2))

                    If oQuery.Open Then

                        If oQuery.RowCount > 0 Then
                            _Eof = False
                            ' Rows are read from Tables(0) right after Clear and Add, which relies
                            ' on Clear leaving _Data without any tables.
                            Clear()
                            _Data.Tables.Add(oQuery.Data)

                            row = _Data.Tables(0).Rows(0)

                            ' The client name comes from the sale header's Factura_Cliente, not
                            ' from the Cliente catalogue; the Apartado query below supplies only
                            ' Cliente_Id.
                            _Cols.Cliente_Nombre = CStr(row("Factura_Cliente"))

                            row = Nothing

                            oQuery.Clear()

                            oQuery.Selected(New TField("A", "Cliente_Id"))
                            oQuery.Selected(New TField("A", "Apdo_Fecha"))
                            oQuery.Selected(New TField("A", "Apdo_Vencimiento"))
                            oQuery.Selected(New TField("A", "Apdo_Estado"))
                            oQuery.Selected(New TField("A", "Apdo_Total"))
                            oQuery.Selected(New TField("A", "Apdo_Saldo"))
                            oQuery.Selected(New TField("A", "Apdo_Cancelado"))

                            oQuery.From(New TFrom("Apartado", "A", True))

                            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
                            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                            If oQuery.Open Then


                                If oQuery.RowCount > 0 Then
                                    ' The Apartado result replaces the header table in _Data, so
                                    ' after a True return _Data holds the Apartado columns, not
                                    ' the header.
                                    _Eof = False
                                    Clear()
                                    _Data.Tables.Add(oQuery.Data)

                                    row = _Data.Tables(0).Rows(0)
                                    ' Only this fallback branch also writes TipoDoc_id into _Cols;
                                    ' the ticket branch below leaves whatever value the caller
                                    ' set.
                                    _Cols.TipoDoc_id = TTipoDoc.APARTADO
                                    _Cols.Cliente_Id = CInt(row("Cliente_Id"))
                                    _Cols.Fecha = CDate(row("Apdo_Fecha"))
                                    _Cols.Vencimiento = CDate(row("Apdo_Vencimiento"))
                                    _Cols.Estado = CStr(row("Apdo_Estado"))
                                    _Cols.Total = CDbl(row("Apdo_Total"))
                                    _Cols.Saldo = CDbl(row("Apdo_Saldo"))
                                    _Cols.Cancelado = CDbl(row("Apdo_Cancelado"))

                                    row = Nothing

                                    Return True


                                Else
                                    Return False
                                End If

                            Else
                                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                                _MsgError = oQuery.MSG_Error
                                Return False

                            End If

                        Else
                            ' When the header is missing from both tables, _Cols is reset through
                            ' Initialize and _Eof is set. A missing Apartado row, by contrast,
                            ' returns False with neither.
                            _Eof = True
                            _MsgError = "No hay datos"
                            _Cols.Initialize()
                            Return False


                        End If

                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                        _MsgError = oQuery.MSG_Error
                        Return False


                    End If

                Else
                    ' The ticket header was found: the same Apartado lookup as in the fallback
                    ' branch follows, reading the same seven columns into _Cols.
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(oQuery.Data)

                    row = _Data.Tables(0).Rows(0)

                    _Cols.Cliente_Nombre = CStr(row("Factura_Cliente"))

                    row = Nothing

                    oQuery.Clear()

                    oQuery.Selected(New TField("A", "Cliente_Id"))
                    oQuery.Selected(New TField("A", "Apdo_Fecha"))
                    oQuery.Selected(New TField("A", "Apdo_Vencimiento"))
                    oQuery.Selected(New TField("A", "Apdo_Estado"))
                    oQuery.Selected(New TField("A", "Apdo_Total"))
                    oQuery.Selected(New TField("A", "Apdo_Saldo"))
                    oQuery.Selected(New TField("A", "Apdo_Cancelado"))

                    oQuery.From(New TFrom("Apartado", "A", True))

                    oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
                    oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                    If oQuery.Open Then


                        If oQuery.RowCount > 0 Then
                            _Eof = False
                            Clear()
                            _Data.Tables.Add(oQuery.Data)

                            row = _Data.Tables(0).Rows(0)

                            _Cols.Cliente_Id = CInt(row("Cliente_Id"))
                            _Cols.Fecha = CDate(row("Apdo_Fecha"))
                            _Cols.Vencimiento = CDate(row("Apdo_Vencimiento"))
                            _Cols.Estado = CStr(row("Apdo_Estado"))
                            _Cols.Total = CDbl(row("Apdo_Total"))
                            _Cols.Saldo = CDbl(row("Apdo_Saldo"))
                            _Cols.Cancelado = CDbl(row("Apdo_Cancelado"))

                            row = Nothing

                            Return True


                        Else
                            Return False
                        End If

                    Else
                        WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                        _MsgError = oQuery.MSG_Error
                        Return False

                    End If

                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ListKey")
                _MsgError = oQuery.MSG_Error
                Return False


            End If


        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False

        End Try


    End Function

    ''' <summary>
    ''' List ignores Param. It reads one header row for the key in _Cols from Factura_Encabezado
    ''' only, never Ticket_Encabezado, and leaves that table in _Data. It returns True even when
    ''' nothing matched, so _Eof is what tells the caller whether a row came back.
    ''' </summary>
    Public Overrides Function List(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean

        Try

            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "TipoDoc_id"))
            oQuery.Selected(New TField("A", "Suc_Id"))
            oQuery.Selected(New TField("A", "Caja_Id"))
            oQuery.Selected(New TField("A", "Factura_Id"))
            oQuery.Selected(New TField("A", "Tipo_Id"))
            oQuery.Selected(New TField("A", "Bodega_Id"))
            oQuery.Selected(New TField("A", "Cliente_Id"))
            oQuery.Selected(New TField("A", "Usuario_Id"))
            oQuery.Selected(New TField("A", "Vendedor_Id"))
            oQuery.Selected(New TField("A", "Factura_Fecha"))
            oQuery.Selected(New TField("A", "Factura_Articulos"))
            oQuery.Selected(New TField("A", "Factura_Cliente"))
            oQuery.Selected(New TField("A", "Factura_Puntos"))
            oQuery.Selected(New TField("A", "Factura_Costo"))
            oQuery.Selected(New TField("A", "Factura_Exento"))
            oQuery.Selected(New TField("A", "Factura_Exento_Bruto"))
            oQuery.Selected(New TField("A", "Factura_Gravado"))
            oQuery.Selected(New TField("A", "Factura_Gravado_Bruto"))
            oQuery.Selected(New TField("A", "Factura_Subtotal"))
            oQuery.Selected(New TField("A", "Factura_Descuento"))
            oQuery.Selected(New TField("A", "Factura_Impuesto"))
            oQuery.Selected(New TField("A", "Factura_Gasto"))
            oQuery.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            oQuery.Selected(New TField("A", "Factura_Total"))

            oQuery.From(New TFrom("Factura_Encabezado", "A", True))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then
                _Eof = (oQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(oQuery.Data)
                _MsgError = ""
                ' _Cols is reset after the query, so the key it held is gone once List returns;
                ' set it again before any other key-based call.
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "List")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' ReImprimir gathers what a reprint needs into _RegFactura. It loads the sale header and lines
    ''' from the ticket tables, or from the factura tables when no ticket header exists, then the
    ''' client, seller and user names, and finally the layaway's due date, balance, paid amount and
    ''' receipt number. It returns True only when the header is found and the combined Apartado and
    ''' Recibo query returns a row.
    ''' </summary>
    Public Function ReImprimir() As Boolean

        Dim result As Boolean = False
        Try
            If Consulta_Encabezado("Ticket_Encabezado") Then
                ' The detail result is not checked, so a header with no lines still counts as
                ' found.
                Consulta_Detalle("Ticket_Detalle")
                result = True
            Else
                If Consulta_Encabezado("Factura_Encabezado") Then
                    Consulta_Detalle("Factura_Detalle")
                    result = True
                End If
            End If

            ' The client, seller and user lookups are optional; a failed ListKey leaves the
            ' matching _RegFactura fields as they were.
            If result Then

                ' These lookup objects are built on the same connection and keyed from the header
                ' just loaded into _RegFactura, not from _Cols.
                Dim oCliente As New TCliente(_Transaccion.Conexion)
                Dim oVendedor As New TVendedor(_Transaccion.Conexion)
                Dim oUsuario As New TSegUsuario(_Transaccion.Conexion)

                oCliente.Col.Emp_Id = _RegFactura.Emp_Id
                oCliente.Col.Cliente_Id = _RegFactura.Cliente_Id

                If oCliente.ListKey Then
                    _RegFactura.Cliente = oCliente.Col.Nombre
                    _RegFactura.Cliente_Plazo = oCliente.Col.Plazo
                    _RegFactura.Cliente_Precio = oCliente.Col.Precio
                    ' The due date is the sale date plus the client's credit term in days.
                    ' Example: a sale at 10:00 on day 1 with Plazo 30 falls due on day 31 at
                    ' 10:00.
                    _RegFactura.Fecha_Vence = _RegFactura.Fecha.AddDays(oCliente.Col.Plazo)
                End If

                oVendedor.Col.Emp_Id = _RegFactura.Emp_Id
                oVendedor.Col.Vendedor_Id = _RegFactura.Vendedor_Id

                If oVendedor.ListKey Then
                    _RegFactura.Vendedor = oVendedor.Col.Nombre
                End If

                oUsuario.Col.Usuario_Id = _RegFactura.Usuario_Id
                If oUsuario.ListKey Then
                    _RegFactura.Usuario = oUsuario.Col.Nombre

                End If


                ' The Apartado row and the Recibo row are selected together, and the Recibo is
                ' matched by Suc_Documento, Caja_Documento and Documento_Id against the layaway
                ' key. Only the first returned row is read, so when several receipts match, the
                ' one shown depends on the order the query returns them.
                Dim oQuery As New TQuery(_Transaccion.Conexion)

                oQuery.Selected(New TField("A", "Apdo_Vencimiento"))
                oQuery.Selected(New TField("A", "Apdo_Saldo"))
                oQuery.Selected(New TField("A", "Apdo_Cancelado"))
                ' Recibo_Id comes from the Recibo table selected below as B; the other three
                ' columns come from Apartado.
                oQuery.Selected(New TField("B", "Recibo_Id"))


                oQuery.From(New TFrom("Apartado", "A", True))
                oQuery.From(New TFrom("Recibo", "B", True))

                oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
                oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                oQuery.Where(New TField("B", "Suc_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                oQuery.Where(New TField("B", "Caja_Documento"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                oQuery.Where(New TField("B", "Documento_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                If oQuery.Open Then
                    ' No combined row, for example a layaway without any receipt, makes the whole
                    ' reprint return False, even though _RegFactura is already filled.
                    If oQuery.RowCount > 0 Then

                        ' A null layaway column falls back to Nothing or 0.
                        _RegFactura.Vencimiento = CDate(IIf(Not IsDBNull(oQuery.Data.Rows(0)("Apdo_Vencimiento")), oQuery.Data.Rows(0)("Apdo_Vencimiento"), Nothing))
                        _RegFactura.Monto_Cancelado = CDbl(IIf(Not IsDBNull(oQuery.Data.Rows(0)("Apdo_Cancelado")), oQuery.Data.Rows(0)("Apdo_Cancelado"), 0))
                        _RegFactura.Monto_Saldo = CDbl(IIf(Not IsDBNull(oQuery.Data.Rows(0)("Apdo_Saldo")), oQuery.Data.Rows(0)("Apdo_Saldo"), 0))
                        _RegFactura.Recibo_Id = CInt(IIf(Not IsDBNull(oQuery.Data.Rows(0)("Recibo_Id")), oQuery.Data.Rows(0)("Recibo_Id"), ""))


                        Return True
                    Else
                        Return False
                    End If
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "ReImprimir")
                    _MsgError = oQuery.MSG_Error
                    Return False

                End If

            Else
                Return False
            End If

        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ' This returns result, which is already True once a header was found, so an exception
            ' in the later lookups still yields True with _MsgError set.
            Return result

        End Try
    End Function

    ''' <summary>
    ''' Buscar_Apartados lists the layaways of the company and branch in _Cols whose state equals
    ''' _Cols.Estado, joined to their client rows for pCadena_Id. pTipo_Busqueda then narrows the
    ''' list: AP matches the layaway number, CC the client's Cliente_Cedula, NC the name, and TC the
    ''' phone. Any other code adds no filter, so every layaway in that state comes back.
    ''' </summary>
    Public Function Buscar_Apartados(ByVal pTipo_Busqueda As String, ByVal pCadena_Id As Integer, ByVal pFiltro As String) As Boolean


        Try

            Dim oQuery As New TQuery(_Transaccion.Conexion)

            ' Columns are aliased Caja, Apartado, Estado, Sucursal, Cliente and Nombre; these are
            ' the column names callers find in the resulting Apartado table.
            oQuery.Selected(New TField("A", "Caja_Id", "Caja"))
            oQuery.Selected(New TField("A", "Factura_Id", "Apartado"))
            oQuery.Selected(New TField("A", "Apdo_Estado", "Estado"))
            oQuery.Selected(New TField("A", "Suc_Id", "Sucursal"))
            oQuery.Selected(New TField("A", "Cliente_Id", "Cliente"))
            oQuery.Selected(New TField("B", "Cliente_Nombre", "Nombre"))

            oQuery.From(New TFrom("Apartado", "A", True))
            oQuery.From(New TFrom("Cliente", "B", True))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue(_Cols.Estado))


            ' These two conditions join Cliente to Apartado on company and client; the chain
            ' filter that follows applies to the client row.
            oQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oQuery.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            oQuery.Where(New TField("B", "Cadena_Id"), OperadoresFiltros.Igual, New TValue(pCadena_Id))

            If pTipo_Busqueda = "AP" Then
                oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(pFiltro))
            ElseIf pTipo_Busqueda = "CC" Then
                oQuery.Where(New TField("B", "Cliente_Cedula"), OperadoresFiltros.Igual, New TValue(pFiltro))
            ElseIf pTipo_Busqueda = "NC" Then
                ' NC matches the name with the Parecido operator over a TConjunto built from
                ' pFiltro, while the other codes require an exact match.
                oQuery.Where(New TField("B", "Cliente_Nombre"), OperadoresFiltros.Parecido, New TConjunto(pFiltro))
            ElseIf pTipo_Busqueda = "TC" Then
                oQuery.Where(New TField("B", "Cliente_Telefono"), OperadoresFiltros.Igual, New TValue(pFiltro))
            End If
            If oQuery.Open Then
                ' An empty result returns False and leaves _MsgError untouched; only a failed Open
                ' or an exception sets it.
                If oQuery.Data.Rows.Count > 0 Then
                    ' Unlike the key-based reads, this does not clear _Data first. DataSet rejects
                    ' a second table with the same name, so a repeat call on the same object
                    ' without clearing ends in the catch and returns False.
                    oQuery.Data.TableName = "Apartado"
                    _Data.Tables.Add(oQuery.Data)
                    Return True
                Else
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Buscar_Apartados")
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Anulacion only sets Apdo_Estado to AN, in its own transaction. Unlike Anular it leaves
    ''' Apartado_Fec_Actualizacion, the serial rows and the inventory untouched, so it does not
    ''' affect the date guard of a later Modify.
    ''' </summary>
    Public Function Anulacion() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim oQuery As New TUpdate(_Transaccion.Conexion)

            oQuery.Table = "Apartado"
            oQuery.SetValue("Apdo_Estado", New TValue("AN"))

            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Not oQuery.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Anular")
                _MsgError = oQuery.MSG_Error
                _Transaccion.RollBack()
                Return False
            Else
                _Transaccion.Commit()
                Return True
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Anular cancels a layaway in one transaction. It sets the state to AN and the update date to
    ''' Now, marks every serial row of the document as returned, and moves the goods back when the
    ''' register uses separate warehouses. A failure in any of these steps rolls back all three, and
    ''' pUsuario_id is recorded as the user on the return movement.
    ''' </summary>
    Public Function Anular(ByVal pUsuario_id As Long) As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim oQuery As New TUpdate(_Transaccion.Conexion)

            oQuery.Table = "Apartado"
            oQuery.SetValue("Apdo_Estado", New TValue("AN"))
            oQuery.SetValue("Apartado_Fec_Actualizacion", New TValue(Now))

            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Not oQuery.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Anular")
                _MsgError = oQuery.MSG_Error
                _Transaccion.RollBack()
                Return False
            Else

                '------------------------------------------------------------------------------
                '---- Devolver las series
                '------------------------------------------------------------------------------
                If Not DevolverSeries() Then Throw New Exception(_MsgError)

                '------------------------------------------------------------------------------
                '---- Movimiento de Inventario
                '------------------------------------------------------------------------------
                If Not Generar_Movimiento_Inventario_Anulacion(pUsuario_id) Then Throw New Exception(_MsgError)

                '------------------------------------------------------------------------------
                _Transaccion.Commit()
                Return True

            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Exists checks only the Apartado table, using the full key including _Cols.TipoDoc_id. False
    ''' covers both "no row" and a failed query, and only a failed query sets _MsgError.
    ''' </summary>
    Public Function Exists() As Boolean
        Try

            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))

            oQuery.From(New TFrom("Apartado", "A", True))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then


                If oQuery.RowCount > 0 Then

                    Return True


                Else
                    Return False
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Exists")
                _MsgError = oQuery.MSG_Error
                Return False

            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Existe returns the matching Apartado row's Emp_Id, Apartado_Fec_Actualizacion and
    ''' Apdo_Cancelado, which gives a caller the stored update date that Modify's guard compares
    ''' against. Nothing means either no row or a failure, and only a failure sets _MsgError.
    ''' </summary>
    Public Function Existe() As DataTable

        Try

            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Apartado_Fec_Actualizacion"))
            oQuery.Selected(New TField("A", "Apdo_Cancelado"))

            oQuery.From(New TFrom("Apartado", "A", True))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then


                If oQuery.RowCount > 0 Then

                    Return oQuery.Data


                Else
                    Return Nothing
                End If

            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "Exists")
                _MsgError = oQuery.MSG_Error
                Return Nothing

            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lista_Apartados_Despacho lists every layaway of the company and branch in state CA whose
    ''' Apdo_Factura_Fecha lies between pFechaInicio and pFechaFinal, together with each client's
    ''' name. Caja_Id is not filtered, so all registers of the branch are included. Rows are ordered
    ''' by that date, aliased Fecha, and then by client.
    ''' </summary>
    Public Function Lista_Apartados_Despacho(ByVal pFechaInicio As Date, ByVal pFechaFinal As Date) As Boolean
        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Suc_Id"))
            oQuery.Selected(New TField("A", "Caja_Id"))
            oQuery.Selected(New TField("A", "Factura_Id"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Caja"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Id"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Fecha", "Fecha"))
            oQuery.Selected(New TField("A", "Apdo_Impreso"))
            oQuery.Selected(New TField("A", "Cliente_Id"))
            oQuery.Selected(New TField("C", "Cliente_Nombre"))


            oQuery.From(New TFrom("Apartado", "A", True))
            oQuery.From(New TFrom("Cliente", "C", True))

            oQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oQuery.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            ' Apdo_Impreso is returned but not filtered on, so both printed and unprinted layaways
            ' appear.
            oQuery.Where(New TField("A", "Apdo_Estado"), OperadoresFiltros.Igual, New TValue("CA"))
            ' Both bounds are inclusive. If pFechaFinal carries a midnight time, rows later on
            ' that same day fall outside the range.
            oQuery.Where(New TField("A", "Apdo_Factura_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(pFechaInicio))
            oQuery.Where(New TField("A", "Apdo_Factura_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(pFechaFinal))

            oQuery.OrdenBy(New TField("Fecha"), TipoOrden.Ascendente)
            oQuery.OrdenBy(New TField("A", "Cliente_Id"), TipoOrden.Ascendente)

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    ' The result is appended to _Data without Clear and without renaming the
                    ' table.
                    _Data.Tables.Add(oQuery.Data)
                Else
                    ' An empty range is turned into an exception, so it is logged and returned as
                    ' False with a readable message, just like a query failure.
                    Throw New Exception("No hay valores de despacho")
                End If
            Else
                Throw New Exception(oQuery.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Lista_Apartados_Despacho")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imprimir_Apartados_Despacho loads one layaway for a despatch printout. Table Factura holds
    ''' the Apartado row joined to Apartado_Encabezado for Factura_Articulos and to Cliente for the
    ''' name, and table Detalle holds its lines with article names from Articulo_Info. A missing
    ''' header raises an error; missing lines do not.
    ''' </summary>
    Public Function Imprimir_Apartados_Despacho() As Boolean
        Try

            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "Suc_Id"))
            oQuery.Selected(New TField("A", "Caja_Id"))
            oQuery.Selected(New TField("A", "Factura_Id"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Caja"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Id"))
            oQuery.Selected(New TField("A", "Apdo_Factura_Fecha", "Fecha"))
            oQuery.Selected(New TField("A", "Apdo_Impreso"))
            oQuery.Selected(New TField("A", "Cliente_Id"))
            oQuery.Selected(New TField("C", "Cliente_Nombre"))
            oQuery.Selected(New TField("B", "Factura_Articulos"))


            oQuery.From(New TFrom("Apartado", "A", True))
            ' Apartado_Encabezado is joined on all five key columns, so a layaway with no row
            ' there is left out and the method fails.
            oQuery.From(New TFrom("Apartado_Encabezado", "B", True))
            oQuery.From(New TFrom("Cliente", "C", True))

            oQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oQuery.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            oQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            oQuery.Where(New TField("B", "TipoDoc_Id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_Id"))
            oQuery.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            oQuery.Where(New TField("B", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            oQuery.Where(New TField("B", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    ' _Data is not cleared first; if a table named Factura or Detalle already
                    ' exists, Add throws and the method returns False.
                    oQuery.Data.TableName = "Factura"
                    _Data.Tables.Add(oQuery.Data)

                    '-------------------------------------------------------

                    Dim oQueryDet As New TQuery(_Transaccion.Conexion)
                    oQueryDet.Selected(New TField("A", "Detalle_Id"))
                    oQueryDet.Selected(New TField("A", "Articulo_Id"))
                    oQueryDet.Selected(New TField("B", "Articulo_Nombre"))
                    oQueryDet.Selected(New TField("A", "Detalle_Cantidad"))

                    oQueryDet.From(New TFrom("Apartado_Detalle", "A", True))
                    oQueryDet.From(New TFrom("Articulo_Info", "B", True))


                    oQueryDet.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                    oQueryDet.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                    oQueryDet.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    oQueryDet.Where(New TField("A", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
                    oQueryDet.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    oQueryDet.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                    oQueryDet.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

                    If oQueryDet.Open Then
                        ' With zero lines, _Data has no Detalle table even though the method
                        ' returns True, so readers must check that the table exists.
                        If oQueryDet.RowCount > 0 Then
                            oQueryDet.Data.TableName = "Detalle"
                            _Data.Tables.Add(oQueryDet.Data)
                        End If
                    Else
                        Throw New Exception(oQueryDet.MSG_Error)
                    End If
                Else
                    Throw New Exception("No hay valores de despacho")
                End If
            Else
                Throw New Exception(oQuery.MSG_Error)
            End If
            Return True
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Imprimir_Apartados_Despacho")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' EstadoImpreso_Apartado sets Apdo_Impreso to True in its own transaction. It filters on
    ''' TTipoDoc.APARTADO instead of _Cols.TipoDoc_id, so only the other four key fields need to be
    ''' set. Only Execute's result is checked, not RowAfected as in Modify.
    ''' </summary>
    Public Function EstadoImpreso_Apartado() As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim oQuery As New TUpdate(_Transaccion.Conexion)

            oQuery.Table = "Apartado"
            oQuery.SetValue("Apdo_Impreso", New TValue(True))

            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Not oQuery.Execute() Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "EstadoImpreso_Apartado")
                _MsgError = oQuery.MSG_Error
                _Transaccion.RollBack()
                Return False
            Else
                _Transaccion.Commit()
                Return True
            End If
        Catch ex As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function


#Region "Funciones Privadas del Objeto"

    ''' <summary>
    ''' Fills _Cols from the first row of the first table in _Data. That table must carry Usuario_Id
    ''' and Vendedor_Id. A null Apdo_ column falls back to Nothing or 0.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Cargar los campos del objeto

        _Cols.Initialize()

        Dim row As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = CInt(row("Emp_Id"))
        ' TipoDoc_id is fixed to APARTADO, so the source table needs no TipoDoc_id column.
        _Cols.TipoDoc_id = TTipoDoc.APARTADO
        _Cols.Suc_Id = CInt(row("Suc_Id"))
        _Cols.Caja_Id = CInt(row("Caja_Id"))
        _Cols.Factura_Id = CLng(row("Factura_Id"))
        _Cols.Cliente_Id = CInt(row("Cliente_Id"))
        ' IIf evaluates both branches but only the chosen value is converted. CDate(Nothing) gives
        ' the default Date, so a null Apdo_Fecha reads as the minimum date instead of failing.
        _Cols.Fecha = CDate(IIf(Not IsDBNull(row("Apdo_Fecha")), row("Apdo_Fecha"), Nothing))
        _Cols.Vencimiento = CDate(IIf(Not IsDBNull(row("Apdo_Vencimiento")), row("Apdo_Vencimiento"), Nothing))
        _Cols.Estado = CStr(IIf(Not IsDBNull(row("Apdo_Estado")), row("Apdo_Estado"), ""))
        _Cols.Total = CDbl(IIf(Not IsDBNull(row("Apdo_Total")), row("Apdo_Total"), 0))
        _Cols.Saldo = CDbl(IIf(Not IsDBNull(row("Apdo_Saldo")), row("Apdo_Saldo"), 0))
        _Cols.Cancelado = CDbl(IIf(Not IsDBNull(row("Apdo_Cancelado")), row("Apdo_Cancelado"), 0))

        _Cols.Usuario_id = CInt(row("Usuario_Id"))
        _Cols.Vendedor_id = CInt(row("Vendedor_Id"))


        row = Nothing

    End Sub

    ''' <summary>
    ''' This always returns 1. The inserts in this class take Factura_Id from the incoming rows
    ''' rather than from this value.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Return 1

    End Function

    ''' <summary>
    ''' Writes the sale header into Ticket_Encabezado from the first Encabezado row of _Data.
    ''' Emp_Id, TipoDoc_id, Suc_Id, Caja_Id and Fecha come from _Cols, and everything else,
    ''' including Factura_Id, comes from the row. On success it also queues the sale in
    ''' Ticket_Cola_Acumulados, and both inserts must succeed for True.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Try

            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim row As DataRow = _Data.Tables("Encabezado").Rows(0)
            oInsert.Table = "Ticket_Encabezado"

            oInsert.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            oInsert.Into("TipoDoc_id", New TValue(_Cols.TipoDoc_id))
            oInsert.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            oInsert.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            oInsert.Into("Factura_Id", New TValue(row("Factura_Id")))
            oInsert.Into("Tipo_Id", New TValue(row("Tipo_Id")))
            oInsert.Into("SubDoc_id", New TValue(row("SubDoc_id")))
            oInsert.Into("Bodega_Id", New TValue(row("Bodega_Id")))
            oInsert.Into("Cliente_Id", New TValue(row("Cliente_Id")))
            oInsert.Into("Operacion_id", New TValue(row("Operacion_id")))
            oInsert.Into("Cierre_id", New TValue(row("Cierre_id")))
            oInsert.Into("Usuario_Id", New TValue(row("Usuario_Id")))
            oInsert.Into("Vendedor_Id", New TValue(row("Vendedor_Id")))
            oInsert.Into("Factura_Fecha", New TValue(_Cols.Fecha))
            ' Source column names drop the Factura_ prefix: Articulos feeds Factura_Articulos,
            ' Total feeds Factura_Total, and so on. A missing source column throws and fails the
            ' header.
            oInsert.Into("Factura_Articulos", New TValue(row("Articulos")))
            oInsert.Into("Factura_Cliente", New TValue(row("Cliente")))
            oInsert.Into("Factura_Puntos", New TValue(row("Puntos")))
            oInsert.Into("Factura_Costo", New TValue(row("Costo")))
            oInsert.Into("Factura_Costo_Dolar", New TValue(row("Costo_Dolar")))
            oInsert.Into("Factura_Exento", New TValue(row("Exento")))
            oInsert.Into("Factura_Exento_Bruto", New TValue(row("Exento_Bruto")))
            oInsert.Into("Factura_Gravado", New TValue(row("Gravado")))
            oInsert.Into("Factura_Gravado_Bruto", New TValue(row("Gravado_Bruto")))
            oInsert.Into("Factura_Subtotal", New TValue(row("Subtotal")))
            oInsert.Into("Factura_Descuento", New TValue(row("Descuento")))
            ' These two source columns are optional; every other column is mandatory. If
            ' Descuento_Gravado is missing, the empty catch swallows the error and neither column
            ' is added. If only Descuento_Exento is missing, the first column is kept.
            Try
                oInsert.Into("Factura_Descuento_Gravado", New TValue(row("Descuento_Gravado")))
                oInsert.Into("Factura_Descuento_Exento", New TValue(row("Descuento_Exento")))
            Catch ex As Exception

            End Try

            oInsert.Into("Factura_Impuesto", New TValue(row("Impuesto")))
            oInsert.Into("Factura_Gasto", New TValue(row("Gasto")))
            oInsert.Into("Factura_Total_Sin_Redondeo", New TValue(row("Total_Sin_Redondeo")))
            oInsert.Into("Factura_Total", New TValue(row("Total")))
            oInsert.Into("Factura_Saldo", New TValue(row("Saldo")))
            oInsert.Into("Factura_Porc_Desc_Global", New TValue(row("Porcentaje_Descuento_Global")))

            oInsert.Into("Factura_AcumMonedero", New TValue(row("AcumMonedero")))
            oInsert.Into("MonederoTarj_id", New TValue(row("MonederoTarj_id")))
            oInsert.Into("Factura_OnLine", New TValue(row("OnLine")))
            oInsert.Into("Factura_FP_Efectivo", New TValue(row("FP_Efectivo")))
            oInsert.Into("Factura_FP_Tarjeta", New TValue(row("FP_Tarjeta")))
            oInsert.Into("Factura_FP_Cheque", New TValue(row("FP_Cheque")))
            oInsert.Into("Factura_FP_Monedero", New TValue(row("FP_Monedero")))
            oInsert.Into("Factura_FP_NotaCredito", New TValue(row("FP_NotaCredito")))
            oInsert.Into("Factura_FP_Cupon", New TValue(row("FP_Cupon")))
            oInsert.Into("Factura_FP_Puntos", New TValue(row("FP_Puntos")))
            oInsert.Into("Factura_Origen", New TValue(row("Factura_Origen")))
            ' Factura_Cedi and PreFactura_id are always written as False and 0, whatever the
            ' source row holds.
            oInsert.Into("Factura_Cedi", New TValue(False))
            oInsert.Into("PreFactura_id", New TValue(0))
            oInsert.Into("CF_Tarjeta_Id", New TValue(row("CF_Tarjeta_Id")))

            If Not oInsert.Execute Then
                _MsgError = "Encabezado " & oInsert.MSG_Error & oInsert.SQL
                Return False

            Else
                ' The queue row reuses the same TInsert after Clear, takes its key from the row,
                ' and sets Factura_Aplicada to False. If it fails, it returns False without the
                ' Encabezado prefix or SQL text, and Insert's rollback also removes the header
                ' written above.
                oInsert.Clear()
                oInsert.Table = "Ticket_Cola_Acumulados"

                oInsert.Into("Emp_Id", New TValue(row("Emp_Id")))
                oInsert.Into("Suc_Id", New TValue(row("Suc_Id")))
                oInsert.Into("Caja_Id", New TValue(row("Caja_Id")))
                oInsert.Into("Factura_Id", New TValue(row("Factura_Id")))
                oInsert.Into("Factura_Tipo", New TValue(row("Tipo_Id")))
                oInsert.Into("Cierre_Id", New TValue(row("Cierre_Id")))
                oInsert.Into("Factura_Aplicada", New TValue(False))
                oInsert.Into("Factura_Fecha", New TValue(_Cols.Fecha))

                If Not oInsert.Execute Then
                    _MsgError = oInsert.MSG_Error
                    Return False
                Else
                    Return True
                End If

            End If

        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Ticket_Detalle row per row of the Detalle table, numbering Detalle_Id 1, 2, 3 in
    ''' table order and never reading a number from the source row; every line gets _Cols.Fecha. An
    ''' empty table inserts nothing and returns True. A missing table makes the loop throw, so the
    ''' method returns False.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Try
            Dim oRow As DataRow
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim secDet As Integer = 0
            Dim oMov As New TMovimiento(_Transaccion.Conexion, True)

            For Each oRow In _Data.Tables("Detalle").Rows

                oInsert.Clear()
                secDet += 1

                '------------------------------------------------------------------
                ' Insertar partida de detalle


                oInsert.Table = "Ticket_Detalle"
                oInsert.Into("Emp_Id", New TValue(oRow("Emp_Id")))
                oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
                oInsert.Into("Suc_Id", New TValue(oRow("Suc_Id")))
                oInsert.Into("Caja_Id", New TValue(oRow("Caja_Id")))
                oInsert.Into("Factura_Id", New TValue(oRow("Factura_Id")))
                oInsert.Into("Detalle_Id", New TValue(secDet))
                oInsert.Into("Articulo_Id", New TValue(oRow("Articulo_Id")))
                oInsert.Into("Bodega_Id", New TValue(oRow("Bodega_Id")))
                oInsert.Into("Detalle_Fecha", New TValue(_Cols.Fecha))
                oInsert.Into("Detalle_Cantidad", New TValue(oRow("Cantidad")))
                oInsert.Into("Detalle_Articulo_Nombre", New TValue(oRow("Articulo_Nombre")))
                oInsert.Into("Detalle_Costo_Unitario", New TValue(oRow("Costo_Unitario")))
                oInsert.Into("Detalle_Precio_Unitario", New TValue(oRow("Precio_Unitario")))
                oInsert.Into("Detalle_Descuento_Monto", New TValue(oRow("Descuento_Monto")))
                oInsert.Into("Detalle_Descuento_Porc", New TValue(oRow("Descuento_Porc")))
                oInsert.Into("Detalle_Impuesto_Monto", New TValue(oRow("Impuesto_Monto")))
                oInsert.Into("Detalle_Impuesto_Porc", New TValue(oRow("Impuesto_Porc")))
                oInsert.Into("Detalle_Gasto_Monto", New TValue(oRow("Gasto_Monto")))
                oInsert.Into("Detalle_Puntaje", New TValue(oRow("Puntaje")))
                oInsert.Into("Detalle_Total", New TValue(oRow("Total")))
                oInsert.Into("Detalle_AcumMonedero", New TValue(oRow("AcumMonedero")))
                oInsert.Into("Detalle_PorcMonedero", New TValue(oRow("PorcMonedero")))
                oInsert.Into("Detalle_Regalo", New TValue(oRow("Regalo")))

                oInsert.Into("Detalle_Costo_Unitario_Dolar", New TValue(oRow("Costo_Unitario_Dolar")))
                oInsert.Into("Detalle_Tipo_Cambio", New TValue(oRow("Tipo_Cambio")))

                oInsert.Into("Detalle_Tiene_Serie", New TValue(oRow("Tiene_Serie")))


                ' The first failing line stops the loop. Lines already written stay until Insert's
                ' rollback removes them.
                If Not oInsert.Execute() Then
                    _MsgError = "Detalle " & oInsert.MSG_Error & " " & oInsert.SQL
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts Ticket_Detalle_Descuento rows from the Descuento table with their own 1-based
    ''' Detalle_Id counter. A discount's Detalle_Id is therefore its position in this table, not the
    ''' number of the line it discounts; Articulo_Id is what ties it to an item. Example: discounts
    ''' on the second and fifth item lines are stored as Detalle_Id 1 and 2.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Try
            Dim oRow As DataRow
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim secDet As Integer = 0

            For Each oRow In _Data.Tables("Descuento").Rows

                oInsert.Clear()
                secDet += 1

                '------------------------------------------------------------------
                ' Insertar partida de detalle

                oInsert.Table = "Ticket_Detalle_Descuento"
                oInsert.Into("Emp_Id", New TValue(oRow("Emp_Id")))
                oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
                oInsert.Into("Suc_Id", New TValue(oRow("Suc_Id")))
                oInsert.Into("Caja_Id", New TValue(oRow("Caja_Id")))
                oInsert.Into("Factura_Id", New TValue(oRow("Factura_Id")))
                oInsert.Into("Detalle_Id", New TValue(secDet))
                oInsert.Into("Articulo_Id", New TValue(oRow("Articulo_Id")))
                oInsert.Into("Descuento_Id", New TValue(oRow("Descuento_Id")))
                oInsert.Into("Descuento_Nombre", New TValue(oRow("Nombre")))
                oInsert.Into("Descuento_Monto", New TValue(oRow("Monto")))
                oInsert.Into("Descuento_Porcentaje", New TValue(oRow("Porcentaje")))

                If Not oInsert.Execute() Then
                    _MsgError = "Descuentos " & oInsert.MSG_Error & " " & oInsert.SQL
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = "Descuento " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Series are optional: without a Serie table nothing is written and True is returned.
    ''' Otherwise each row becomes a Ticket_Detalle_Serie row with its own 1-based Detalle_ID,
    ''' carrying the serial, its date, the returned flag and date, and the warranty days as
    ''' supplied.
    ''' </summary>
    Protected Function Insertar_Detalle_Serie() As Boolean
        Try
            If _Data.Tables.Contains("Serie") Then

                Dim oInsert As New TInsert(_Transaccion.Conexion)

                Dim oRow As DataRow

                Dim secDet As Integer = 0

                For Each oRow In _Data.Tables("Serie").Rows

                    oInsert.Clear()
                    secDet += 1

                    '------------------------------------------------------------------
                    ' Insertar partida de Detalle de Series

                    oInsert.Table = "Ticket_Detalle_Serie"
                    oInsert.Into("Emp_id", New TValue(oRow("Emp_Id")))
                    oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
                    oInsert.Into("Suc_id", New TValue(oRow("Suc_Id")))
                    oInsert.Into("Caja_id", New TValue(oRow("Caja_Id")))
                    oInsert.Into("Factura_id", New TValue(oRow("Factura_Id")))
                    oInsert.Into("Articulo_id", New TValue(oRow("Articulo_id")))
                    oInsert.Into("Detalle_ID", New TValue(secDet))
                    oInsert.Into("Detalle_Serie", New TValue(oRow("Serie")))
                    oInsert.Into("Detalle_Fecha", New TValue(oRow("Fecha")))
                    oInsert.Into("Detalle_Devuelto", New TValue(oRow("Devuelto")))
                    oInsert.Into("Detalle_Fecha_Dev", New TValue(oRow("Fecha_Dev")))
                    oInsert.Into("Detalle_DiasGarantia", New TValue(oRow("DiasGarantia")))

                    If Not oInsert.Execute() Then
                        _MsgError = "Series " & oInsert.MSG_Error & " " & oInsert.SQL
                        Return False
                    End If

                Next

            End If

            Return True
        Catch ex As Exception
            _MsgError = "Series " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts Ticket_Detalle_Promocion rows from the Promocion table, numbered from 1 within this
    ''' table. The Promocion table must exist even when empty, because it is read without a Contains
    ''' check.
    ''' </summary>
    Protected Function Insertar_Detalle_Promocion() As Boolean
        Try
            Dim oRow As DataRow
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim secDet As Integer = 0

            For Each oRow In _Data.Tables("Promocion").Rows

                oInsert.Clear()
                secDet += 1

                '------------------------------------------------------------------
                ' Insertar partida de detalle

                oInsert.Table = "Ticket_Detalle_Promocion"
                oInsert.Into("Emp_Id", New TValue(oRow("Emp_Id")))
                oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
                oInsert.Into("Suc_Id", New TValue(oRow("Suc_Id")))
                oInsert.Into("Caja_Id", New TValue(oRow("Caja_Id")))
                oInsert.Into("Factura_Id", New TValue(oRow("Factura_Id")))
                oInsert.Into("Detalle_Id", New TValue(secDet))
                oInsert.Into("Articulo_Id", New TValue(oRow("Articulo_Id")))
                oInsert.Into("Promocion_Tipo", New TValue(oRow("Tipo")))
                oInsert.Into("Promocion_Id", New TValue(oRow("Promocion_Id")))
                oInsert.Into("Promocion_Nombre", New TValue(oRow("Nombre")))
                oInsert.Into("Promocion_Precio", New TValue(oRow("Precio")))

                If Not oInsert.Execute() Then
                    _MsgError = "Promociones " & oInsert.MSG_Error & " " & oInsert.SQL
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = "Promocion " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Inserts one Ticket_Detalle_Impuestos row per row of the Impuestos table, numbered from 1
    ''' within this table, with Articulo_Id and Impuesto_Id identifying the item and the tax.
    ''' </summary>
    Protected Function Insertar_Detalle_Impuestos() As Boolean
        Try
            Dim oRow As DataRow
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim secDet As Integer = 0

            For Each oRow In _Data.Tables("Impuestos").Rows

                oInsert.Clear()
                secDet += 1

                '------------------------------------------------------------------
                ' Insertar partida de detalle

                oInsert.Table = "Ticket_Detalle_Impuestos"
                oInsert.Into("Emp_Id", New TValue(oRow("Emp_Id")))
                oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
                oInsert.Into("Suc_Id", New TValue(oRow("Suc_Id")))
                oInsert.Into("Caja_Id", New TValue(oRow("Caja_Id")))
                oInsert.Into("Factura_Id", New TValue(oRow("Factura_Id")))
                oInsert.Into("Detalle_Id", New TValue(secDet))
                oInsert.Into("Articulo_Id", New TValue(oRow("Articulo_Id")))
                oInsert.Into("Impuesto_Id", New TValue(oRow("Impuesto_Id")))
                oInsert.Into("Impuesto_Porc", New TValue(oRow("Porc")))

                ' Cant and Precio are optional source columns. If Cant is missing neither is
                ' written; if only Precio is missing, Cant is kept. The row is inserted either
                ' way.
                Try
                    oInsert.Into("Impuesto_Cant", New TValue(oRow("Cant")))
                    oInsert.Into("Impuesto_Precio", New TValue(oRow("Precio")))
                Catch ex As Exception

                End Try


                If Not oInsert.Execute() Then
                    _MsgError = "Impuestos " & oInsert.MSG_Error & " " & oInsert.SQL
                    Return False
                End If

            Next

            Return True
        Catch ex As Exception
            _MsgError = "impuestos " & ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Writes the layaway's balance row from the first row of the Apartado table in _Data.
    ''' Apdo_Fecha comes from _Cols.Fecha so that it matches the header and line dates.
    ''' </summary>
    Protected Function Insertar_Apartado() As Boolean

        Try
            Dim oInsert As New TInsert(_Transaccion.Conexion)
            Dim oRow As DataRow = _Data.Tables("Apartado").Rows(0)

            oInsert.Table = "Apartado"

            oInsert.Into("Emp_Id", New TValue(oRow("Emp_Id")))
            oInsert.Into("TipoDoc_id", New TValue(oRow("TipoDoc_id")))
            oInsert.Into("Suc_Id", New TValue(oRow("Suc_Id")))
            oInsert.Into("Caja_Id", New TValue(oRow("Caja_Id")))
            oInsert.Into("Factura_Id", New TValue(oRow("Factura_Id")))
            oInsert.Into("Cliente_Id", New TValue(oRow("Cliente_Id")))
            oInsert.Into("Apdo_Fecha", New TValue(_Cols.Fecha))
            oInsert.Into("Apdo_Vencimiento", New TValue(oRow("Vencimiento")))

            ' With Sincroniza set, the balance restarts from the full total and nothing counts as
            ' paid, whatever the incoming Saldo and Cancelado are. Example: Total 500, Saldo 300
            ' and Cancelado 200 are stored as 300 and 200 normally, but as 500 and 0 when
            ' Sincroniza is True.
            If Sincroniza Then
                oInsert.Into("Apdo_Saldo", New TValue(oRow("Total")))
                oInsert.Into("Apdo_Cancelado", New TValue(0))
            Else
                oInsert.Into("Apdo_Saldo", New TValue(oRow("Saldo")))
                oInsert.Into("Apdo_Cancelado", New TValue(oRow("Cancelado")))
            End If

            ' Apdo_Estado is copied as given. Buscar_Apartados and Lista_Apartados_Despacho filter
            ' on this value later, and Anular and Anulacion overwrite it.
            oInsert.Into("Apdo_Estado", New TValue(oRow("Estado")))
            oInsert.Into("Apdo_Total", New TValue(oRow("Total")))

            If oInsert.Execute Then
                Return True
            Else
                _MsgError = "Apartado " & oInsert.MSG_Error & oInsert.SQL
                Return False
            End If

        Catch ex As Exception
            _MsgError = "Apartado " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts the receipt through _Recibo only when _Data has a Recibo table; without one the
    ''' layaway is stored with no receipt and True is returned.
    ''' </summary>
    Protected Function Insertar_Recibo() As Boolean

        Try
            If Me._Data.Tables.Contains("Recibo") Then
                ' The whole DataSet is shared with _Recibo rather than just the Recibo table. The
                ' register operation record is _OperacionCaja.Col as it stands, because nothing in
                ' this class loads it.
                _Recibo.Data = _Data
                _Recibo.OperacionCaja = _OperacionCaja.Col
                If _Recibo.Insert Then
                    Return True
                Else
                    _MsgError = "Recibo " & _Recibo.MSG_Error
                    Return False
                End If
            Else
                Return True
            End If
        Catch ex As Exception
            _MsgError = "Recibo " & ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Moves the sold goods from the register's invoice warehouse to its layaway warehouse when the
    ''' two differ. When they are equal, no movement is created and True is returned. The branch
    ''' parameters and the register record are loaded first because Crear_Tablas_Movimiento reads
    ''' both.
    ''' </summary>
    Protected Function Insertar_Movimiento_Inventario() As Boolean
        Try

            ' The branch parameters are reloaded on every call, keyed by _Cols.Emp_Id and
            ' _Cols.Suc_Id.
            _ParamSuc = New TParametrosSucursal(_Transaccion.Conexion)
            _ParamSuc.Load(_Cols.Emp_Id, _Cols.Suc_Id)

            Dim oCaja As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)

            oCaja.Col.Emp_Id = _Cols.Emp_Id
            oCaja.Col.Suc_Id = _Cols.Suc_Id
            oCaja.Col.Caja_Id = _Cols.Caja_Id

            ' A failed register lookup keeps the previous _RegCaja, and the comparison below reads
            ' whatever it holds.
            If oCaja.ListKey() Then
                _RegCaja = oCaja.Col
            End If

            ' When both warehouse ids are equal, the goods stay where they are and no movement is
            ' written.
            If Not _RegCaja.Bodega_Factura = _RegCaja.Bodega_Apartado Then

                Dim oMov As New TMovimiento(_Transaccion.Conexion, True)

                Dim oDataSet As System.Data.DataSet = Crear_Tablas_Movimiento()

                oMov.Data = oDataSet

                Return oMov.Aplicar_Recibir(True)
            Else
                Return True
            End If

        Catch ex As Exception
            _MsgError = "Recibo " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Marks every Ticket_Detalle_Serie row under the layaway's key as returned, with the current
    ''' time as the return date. A document without serials simply updates no rows.
    ''' </summary>
    Private Function DevolverSeries() As Boolean
        Try
            Dim oQuery As New TUpdate(_Transaccion.Conexion)

            oQuery.Clear()
            oQuery.Table = "Ticket_Detalle_Serie"

            oQuery.SetValue("Detalle_Devuelto", New TValue(True))
            oQuery.SetValue("Detalle_Fecha_Dev", New TValue(Now))

            oQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            oQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If Not oQuery.Execute Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, oQuery.MSG_Error, "DevolverSeries")
                ' Throwing inside the Try sends a failed statement into the same catch as any
                ' other exception, so both return False with the message in _MsgError.
                Throw New Exception(oQuery.MSG_Error)

            End If
            Return True
        Catch ex As Exception

            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Funciones Privadas del Movimiento de Inventario"

    ''' <summary>
    ''' Builds the empty Encabezado schema that TMovimiento receives. Crear_Tablas_Movimiento and
    ''' Crear_Tablas_Movimiento_Anulacion each fill one row of it, so a column added here must be
    ''' set in both builders or it stays DBNull.
    ''' </summary>
    Private Function GenerarTablaEncabezado() As DataTable

        Dim oDT As New DataTable("Encabezado")

        oDT.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))

        oDT.Columns.Add(New DataColumn("SubDoc_id", Type.GetType("System.Int32")))

        oDT.Columns.Add(New DataColumn("Usuario_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Suc_Destino", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Bodega_Destino", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", Type.GetType("System.Int32")))

        oDT.Columns.Add(New DataColumn("Mov_Fecha", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Anulado", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Despachado", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Impreso", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", Type.GetType("System.DateTime")))
        oDT.Columns.Add(New DataColumn("Mov_Fecha_Recibido", Type.GetType("System.DateTime")))

        oDT.Columns.Add(New DataColumn("Mov_Subtotal", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Mov_Total", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Mov_Precio_Total", Type.GetType("System.Double")))

        oDT.Columns.Add(New DataColumn("Mov_Comentario", Type.GetType("System.String")))
        oDT.Columns.Add(New DataColumn("Mov_Estado", Type.GetType("System.String")))

        oDT.Columns.Add(New DataColumn("Mov_Utilizado", Type.GetType("System.Boolean")))
        oDT.Columns.Add(New DataColumn("Mov_Interbodega", Type.GetType("System.Boolean")))
        oDT.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", Type.GetType("System.Boolean")))

        oDT.Columns.Add(New DataColumn("Mov_Usuario_Aplica", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Mov_Usuario_Anula", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Mov_Usuario_Recibe", Type.GetType("System.Int32")))

        Return oDT

    End Function

    ''' <summary>
    ''' Builds the empty Detalle schema for movement lines. Neither builder fills
    ''' Detalle_Cantidad_Rec, so it stays DBNull.
    ''' </summary>
    Private Function GenerarTablaDetalle() As DataTable


        Dim oDT As New DataTable("Detalle")

        oDT.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Bodega_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Mov_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Detalle_Id", Type.GetType("System.Int32")))
        oDT.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        oDT.Columns.Add(New DataColumn("Articulo_Nombre", Type.GetType("System.String")))
        oDT.Columns.Add(New DataColumn("Detalle_Fecha", Type.GetType("System.DateTime")))

        oDT.Columns.Add(New DataColumn("Detalle_Bulto", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Cantidad", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Cantidad_Rec", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", Type.GetType("System.Double")))

        oDT.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Costo_Unitario", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Precio_Unitario", Type.GetType("System.Double")))
        ' Detalle_SubTotal is a String column, so the numeric product each builder assigns is
        ' stored in its text form.
        oDT.Columns.Add(New DataColumn("Detalle_SubTotal", Type.GetType("System.String")))
        oDT.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", Type.GetType("System.Double")))
        oDT.Columns.Add(New DataColumn("Detalle_Estado", Type.GetType("System.String")))

        Return oDT

    End Function

    ''' <summary>
    ''' Builds the DataSet for the transfer created by Insert: one Encabezado row moving goods from
    ''' _RegCaja.Bodega_Factura to Bodega_Apartado within the same branch, and one Detalle row per
    ''' sold line. It reads _Data's Encabezado and Detalle tables, _RegCaja and _ParamSuc, so it
    ''' must run after Insertar_Movimiento_Inventario has loaded the last two.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento() As DataSet


        Dim oDataSet As New DataSet("Movimientos")

        Dim oDTEnc As DataTable = GenerarTablaEncabezado()
        Dim oDTDet As DataTable = GenerarTablaDetalle()


        Dim oRowE As DataRow = Nothing
        Dim oRowEncOri As DataRow = Nothing
        Dim oRowDet As DataRow = Nothing

        '-----------------------------------------------------
        ' Tabla de encabezado

        oRowE = _Data.Tables("Encabezado").Rows(0)

        oRowEncOri = oDTEnc.NewRow

        oRowEncOri("Emp_Id") = oRowE("Emp_Id")
        oRowEncOri("Suc_Id") = oRowE("Suc_Id")
        oRowEncOri("Bodega_Id") = _RegCaja.Bodega_Factura
        oRowEncOri("Mov_Id") = 0

        ' The movement type comes from the branch parameter Mov_Inv_Default_Aptado, whereas the
        ' cancellation builder uses a fixed Tipo_Id of 1.
        oRowEncOri("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Aptado
        oRowEncOri("Usuario_Id") = oRowE("Usuario_Id")
        oRowEncOri("Suc_Destino") = oRowE("Suc_Id")
        ' Source and destination branch are the same and only the warehouse changes;
        ' Mov_Interbodega is set to 1 below.
        oRowEncOri("Bodega_Destino") = _RegCaja.Bodega_Apartado
        oRowEncOri("Mov_Tipo_Ajuste") = 3

        ' The movement is dated with the header row's Fecha, the value captured with the sale, not
        ' with _Cols.Fecha. For an OnLine sale it can therefore differ from the Now stamped on the
        ' ticket.
        oRowEncOri("Mov_Fecha") = oRowE("Fecha")
        oRowEncOri("Mov_Fecha_Aplicado") = Now
        oRowEncOri("Mov_Fecha_Anulado") = CDate("1900-01-01")
        oRowEncOri("Mov_Fecha_Despachado") = CDate("1900-01-01")
        oRowEncOri("Mov_Fecha_Impreso") = CDate("1900-01-01")
        oRowEncOri("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        oRowEncOri("Mov_Fecha_Recibido") = Now


        ' Costs drive the totals: Mov_Subtotal and Mov_Total both take the header's Costo, while
        ' Mov_Precio_Total takes its selling Subtotal.
        oRowEncOri("Mov_Subtotal") = oRowE("Costo")
        oRowEncOri("Mov_Total") = oRowE("Costo")
        oRowEncOri("Mov_Precio_Total") = oRowE("Subtotal")

        oRowEncOri("Mov_Comentario") = "Generado a partir de Apartado"
        oRowEncOri("Mov_Estado") = "RE"

        oRowEncOri("Mov_Utilizado") = 0
        oRowEncOri("Mov_Interbodega") = 1
        oRowEncOri("Mov_Aplicar_Consignacion") = 0

        oRowEncOri("Mov_Usuario_Aplica") = oRowE("Usuario_Id")
        oRowEncOri("Mov_Usuario_Anula") = 0
        oRowEncOri("Mov_Usuario_Recibe") = oRowE("Usuario_Id")

        oDTEnc.Rows.Add(oRowEncOri)

        '-----------------------------------------------------
        ' Tabla de detalle

        Dim secuencia As Integer = 0
        ' Lines are renumbered 1, 2, 3 in the order of the Detalle table, the same numbering
        ' Insertar_Detalle gave the ticket lines.
        For Each oRowD As DataRow In _Data.Tables("Detalle").Rows

            secuencia += 1

            oRowDet = oDTDet.NewRow

            oRowDet("Emp_Id") = oRowE("Emp_Id")
            oRowDet("Suc_Id") = oRowE("Suc_Id")
            oRowDet("Bodega_Id") = _RegCaja.Bodega_Factura

            oRowDet("Mov_Id") = 0
            oRowDet("Detalle_Id") = secuencia
            oRowDet("Articulo_Id") = oRowD("Articulo_Id")

            oRowDet("Detalle_Fecha") = oRowE("Fecha")

            oRowDet("Detalle_Bulto") = 0
            oRowDet("Detalle_Cantidad") = oRowD("Cantidad")

            oRowDet("Detalle_Cantidad_Consignacion") = 0
            ' The whole quantity is firm stock and none is consignment, so Detalle_Cantidad_Firme
            ' equals Detalle_Cantidad.
            oRowDet("Detalle_Cantidad_Firme") = oRowD("Cantidad")

            oRowDet("Detalle_Costo_Bruto_Unitario") = oRowD("Costo_Unitario")
            oRowDet("Detalle_Costo_Unitario") = oRowD("Costo_Unitario")
            oRowDet("Detalle_Precio_Unitario") = oRowD("Precio_Unitario")
            ' This is the line value at cost. Example: Cantidad 3 and Costo_Unitario 12.5 give
            ' 37.5, stored as text because the column is a String.
            oRowDet("Detalle_SubTotal") = oRowD("Cantidad") * oRowD("Costo_Unitario")

            oRowDet("Detalle_Costo_Unitario_Ant") = 0
            oRowDet("Detalle_Costo_Bruto_Anterior") = 0
            oRowDet("Detalle_Estado") = "RE"


            oDTDet.Rows.Add(oRowDet)


        Next

        oDataSet.Tables.Add(oDTEnc)
        oDataSet.Tables.Add(oDTDet)


        Return oDataSet

    End Function

    ''' <summary>
    ''' Builds the reverse transfer for Anular: goods go from Bodega_Apartado back to
    ''' Bodega_Factura. Header values come from RegFactura, and there is one line per row of the
    ''' Detalle table in _RegFactura.Detalle, attributed to pUsuario_id. It needs _RegFactura filled
    ''' by Consulta_Encabezado and Consulta_Detalle, and _RegCaja already loaded.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento_Anulacion(ByVal pUsuario_id As Long) As DataSet


        Dim oDataSet As New DataSet("Movimientos")

        Dim oDTEnc As DataTable = GenerarTablaEncabezado()
        Dim oDTDet As DataTable = GenerarTablaDetalle()


        Dim oRowE As DataRow = Nothing
        Dim oRowEncOri As DataRow = Nothing
        Dim oRowDet As DataRow = Nothing

        '-----------------------------------------------------
        ' Tabla de encabezado

        oRowE = oDTEnc.NewRow

        oRowE("Emp_Id") = RegFactura.Emp_Id
        oRowE("Suc_Id") = RegFactura.Suc_Id
        oRowE("Bodega_Id") = _RegCaja.Bodega_Apartado
        oRowE("Mov_Id") = 0

        oRowE("Tipo_Id") = 1
        oRowE("Usuario_Id") = pUsuario_id
        oRowE("Suc_Destino") = RegFactura.Suc_Id
        oRowE("Bodega_Destino") = _RegCaja.Bodega_Factura
        oRowE("Mov_Tipo_Ajuste") = 3

        ' Unlike the insert builder, which dates the movement with the sale's Fecha, this one
        ' dates the header and every line with Now.
        oRowE("Mov_Fecha") = Now
        oRowE("Mov_Fecha_Aplicado") = Now
        oRowE("Mov_Fecha_Anulado") = CDate("1900-01-01")
        oRowE("Mov_Fecha_Despachado") = CDate("1900-01-01")
        oRowE("Mov_Fecha_Impreso") = CDate("1900-01-01")
        oRowE("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        oRowE("Mov_Fecha_Recibido") = Now


        ' Totals come from the sale header. Example: Exento 100 and Gravado 250 make both
        ' Mov_Subtotal and Mov_Precio_Total 350, while Mov_Total takes the Articulos figure.
        oRowE("Mov_Subtotal") = RegFactura.Exento + RegFactura.Gravado
        oRowE("Mov_Total") = RegFactura.Articulos
        oRowE("Mov_Precio_Total") = RegFactura.Exento + RegFactura.Gravado

        oRowE("Mov_Comentario") = "Generado a partir de Anulacion de Apartado"

        oRowE("Mov_Estado") = "RE"

        oRowE("Mov_Utilizado") = 0
        oRowE("Mov_Interbodega") = 1
        oRowE("Mov_Aplicar_Consignacion") = 0

        oRowE("Mov_Usuario_Aplica") = pUsuario_id
        oRowE("Mov_Usuario_Anula") = 0
        oRowE("Mov_Usuario_Recibe") = pUsuario_id

        oDTEnc.Rows.Add(oRowE)

        '-----------------------------------------------------
        ' Tabla de detalle

        Dim secuencia As Integer = 0
        ' Source column names here carry the Detalle_ prefix as returned by Consulta_Detalle,
        ' unlike the _Data lines used at insert time.
        For Each oRowD As DataRow In _RegFactura.Detalle.Tables("Detalle").Rows

            secuencia += 1

            oRowDet = oDTDet.NewRow

            oRowDet("Emp_Id") = RegFactura.Emp_Id
            oRowDet("Suc_Id") = RegFactura.Suc_Id
            oRowDet("Bodega_Id") = _RegCaja.Bodega_Apartado

            oRowDet("Mov_Id") = 0

            oRowDet("Detalle_Id") = secuencia
            oRowDet("Articulo_Id") = oRowD("Articulo_Id")

            oRowDet("Detalle_Fecha") = Now

            oRowDet("Detalle_Bulto") = 0
            oRowDet("Detalle_Cantidad") = oRowD("Detalle_Cantidad")

            oRowDet("Detalle_Cantidad_Consignacion") = 0
            oRowDet("Detalle_Cantidad_Firme") = oRowD("Detalle_Cantidad")

            oRowDet("Detalle_Costo_Bruto_Unitario") = oRowD("Detalle_Costo_Unitario")
            oRowDet("Detalle_Costo_Unitario") = oRowD("Detalle_Costo_Unitario")
            oRowDet("Detalle_Precio_Unitario") = oRowD("Detalle_Precio_Unitario")
            ' This is the same cost-based value as at insert. Example: 2 units at a
            ' Detalle_Costo_Unitario of 40 give 80, stored as text.
            oRowDet("Detalle_SubTotal") = oRowD("Detalle_Cantidad") * oRowD("Detalle_Costo_Unitario")

            oRowDet("Detalle_Costo_Unitario_Ant") = 0
            oRowDet("Detalle_Costo_Bruto_Anterior") = 0
            oRowDet("Detalle_Estado") = "RE"


            oDTDet.Rows.Add(oRowDet)


        Next

        oDataSet.Tables.Add(oDTEnc)
        oDataSet.Tables.Add(oDTDet)

        Return oDataSet

    End Function

    ''' <summary>
    ''' Runs the reverse transfer during Anular. It refreshes _RegCaja and, when the two warehouses
    ''' differ, reloads the sale header and lines into _Data and _RegFactura, trying the ticket
    ''' tables first and then the factura tables, before building and applying the movement. Equal
    ''' warehouses skip all of this and return True.
    ''' </summary>
    Protected Function Generar_Movimiento_Inventario_Anulacion(ByVal pUsuario_id As Long) As Boolean
        Try

            Dim oCaja As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)

            oCaja.Col.Emp_Id = _Cols.Emp_Id
            oCaja.Col.Suc_Id = _Cols.Suc_Id
            oCaja.Col.Caja_Id = _Cols.Caja_Id

            If oCaja.ListKey() Then
                _RegCaja = oCaja.Col
            End If

            If Not _RegCaja.Bodega_Factura = _RegCaja.Bodega_Apartado Then

                Dim encontrado As Boolean = False

                ' Only the header decides whether the sale was found; the result of the line query
                ' is not checked.
                If Consulta_Encabezado("Ticket_Encabezado") Then
                    Consulta_Detalle("Ticket_Detalle")
                    encontrado = True
                Else
                    If Consulta_Encabezado("Factura_Encabezado") Then
                        Consulta_Detalle("Factura_Detalle")
                        encontrado = True
                    End If
                End If

                If encontrado Then
                    Dim oMov As New TMovimiento(_Transaccion.Conexion, True)

                    Dim oDataSet As System.Data.DataSet = Crear_Tablas_Movimiento_Anulacion(pUsuario_id)

                    oMov.Data = oDataSet

                    Return oMov.Aplicar_Recibir(True)

                Else
                    ' When the header is in neither table, the cancellation fails and Anular rolls
                    ' back the state change and the serial update.
                    _MsgError = "No hay detalle"
                    Return False
                End If

            Else
                Return True
            End If

        Catch ex As Exception
            _MsgError = "Recibo " & ex.Message
            Return False
        End Try
    End Function

#End Region

#Region "Funciones de Reimpresion de Apartados"

    ''' <summary>
    ''' Reads the full sale header for the layaway key from the given table, Ticket_Encabezado or
    ''' Factura_Encabezado, with TipoDoc_id fixed to APARTADO. A match replaces _Data with the
    ''' header table and fills _RegFactura through Record_Load_Factura. No match sets _Eof and
    ''' returns False, and the callers then try the other table.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String) As Boolean
        Try


            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "TipoDoc_id"))
            oQuery.Selected(New TField("A", "Suc_Id"))
            oQuery.Selected(New TField("A", "Caja_Id"))
            oQuery.Selected(New TField("A", "Factura_Id"))
            oQuery.Selected(New TField("A", "Tipo_Id"))
            oQuery.Selected(New TField("A", "SubDoc_id"))
            oQuery.Selected(New TField("A", "Bodega_Id"))
            oQuery.Selected(New TField("A", "Cliente_Id"))
            oQuery.Selected(New TField("A", "Operacion_id"))
            oQuery.Selected(New TField("A", "Cierre_id"))
            oQuery.Selected(New TField("A", "Usuario_Id"))
            oQuery.Selected(New TField("A", "Vendedor_Id"))
            oQuery.Selected(New TField("A", "Factura_Fecha"))
            oQuery.Selected(New TField("A", "Factura_Articulos"))
            oQuery.Selected(New TField("A", "Factura_Cliente"))
            oQuery.Selected(New TField("A", "Factura_Puntos"))
            oQuery.Selected(New TField("A", "Factura_Costo"))
            oQuery.Selected(New TField("A", "Factura_Exento"))
            oQuery.Selected(New TField("A", "Factura_Exento_Bruto"))
            oQuery.Selected(New TField("A", "Factura_Gravado"))
            oQuery.Selected(New TField("A", "Factura_Gravado_Bruto"))
            oQuery.Selected(New TField("A", "Factura_Subtotal"))
            oQuery.Selected(New TField("A", "Factura_Descuento"))
            oQuery.Selected(New TField("A", "Factura_Impuesto"))
            oQuery.Selected(New TField("A", "Factura_Gasto"))
            oQuery.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            oQuery.Selected(New TField("A", "Factura_Redondeo"))
            oQuery.Selected(New TField("A", "Factura_Total"))
            oQuery.Selected(New TField("A", "Factura_Saldo"))
            oQuery.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            oQuery.Selected(New TField("A", "Factura_AcumMonedero"))
            oQuery.Selected(New TField("A", "MonederoTarj_id"))
            oQuery.Selected(New TField("A", "Factura_OnLine"))
            oQuery.Selected(New TField("A", "Factura_FP_Efectivo"))
            oQuery.Selected(New TField("A", "Factura_FP_Tarjeta"))
            oQuery.Selected(New TField("A", "Factura_FP_Cheque"))
            oQuery.Selected(New TField("A", "Factura_FP_Monedero"))
            oQuery.Selected(New TField("A", "Factura_FP_NotaCredito"))
            oQuery.Selected(New TField("A", "Factura_FP_Cupon"))
            oQuery.Selected(New TField("A", "CF_Tarjeta_Id"))

            oQuery.From(New TFrom(pTabla, "A", True))


            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            If oQuery.Open Then
                If oQuery.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(oQuery.Data)
                    ' Record_Load_Factura reads _Data.Tables(0), so it must run right after the
                    ' Clear and Add above.
                    Record_Load_Factura()

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = oQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Reads the layaway's lines from the given detail table. Only lines whose Articulo_Id has an
    ''' Articulo_Info row for the same company are kept, because the two tables are matched on
    ''' Emp_Id and Articulo_Id. When the query opens, the result always replaces _RegFactura.Detalle
    ''' as a table named Detalle, even when empty, and True means at least one line came back.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String) As Boolean

        Try
            Dim oQuery As New TQuery(_Transaccion.Conexion)

            oQuery.Selected(New TField("A", "Emp_Id"))
            oQuery.Selected(New TField("A", "TipoDoc_id"))
            oQuery.Selected(New TField("A", "Suc_Id"))
            oQuery.Selected(New TField("A", "Caja_Id"))
            oQuery.Selected(New TField("A", "Factura_Id"))
            oQuery.Selected(New TField("A", "Detalle_Id"))
            oQuery.Selected(New TField("A", "Articulo_Id"))
            ' Detalle_Articulo_Nombre is aliased to Articulo_Nombre; the other columns keep their
            ' Detalle_ names, which Crear_Tablas_Movimiento_Anulacion reads.
            oQuery.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            oQuery.Selected(New TField("A", "Bodega_Id"))
            oQuery.Selected(New TField("A", "Detalle_Fecha"))
            oQuery.Selected(New TField("A", "Detalle_Cantidad"))
            oQuery.Selected(New TField("A", "Detalle_Saldo"))
            oQuery.Selected(New TField("A", "Detalle_Costo_Unitario"))
            oQuery.Selected(New TField("A", "Detalle_Precio_Unitario"))
            oQuery.Selected(New TField("A", "Detalle_Descuento_Monto"))
            oQuery.Selected(New TField("A", "Detalle_Descuento_Porc"))
            oQuery.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            oQuery.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            oQuery.Selected(New TField("A", "Detalle_Gasto_Monto"))
            oQuery.Selected(New TField("A", "Detalle_Puntaje"))
            oQuery.Selected(New TField("A", "Detalle_Total"))
            oQuery.Selected(New TField("A", "Detalle_AcumMonedero"))
            oQuery.Selected(New TField("A", "Detalle_PorcMonedero"))
            oQuery.Selected(New TField("A", "Detalle_Regalo"))

            oQuery.From(New TFrom(pTabla, "A", True))
            oQuery.From(New TFrom("Articulo_Info", "B", True))


            oQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))

            oQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            oQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.APARTADO))
            oQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            oQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            oQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))

            oQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If oQuery.Open Then

                _RegFactura.Detalle = New DataSet
                oQuery.Data.TableName = "Detalle"
                _RegFactura.Detalle.Tables.Add(oQuery.Data)

                Return oQuery.RowCount > 0
            Else
                _MsgError = oQuery.MSG_Error
                Return False

            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0), the header just loaded by Consulta_Encabezado, into
    ''' _RegFactura. Every column is converted directly with no DBNull check, so a null value throws
    ''' and Consulta_Encabezado returns False with that message.
    ''' </summary>
    Private Sub Record_Load_Factura()
        _RegFactura.Initialize()

        Dim row As DataRow = _Data.Tables(0).Rows(0)

        _RegFactura.Emp_Id = CInt(row("Emp_Id"))
        _RegFactura.TipoDoc_id = CInt(row("TipoDoc_id"))
        _RegFactura.Suc_Id = CInt(row("Suc_Id"))
        _RegFactura.Caja_Id = CInt(row("Caja_Id"))
        _RegFactura.Factura_Id = CLng(row("Factura_Id"))
        _RegFactura.Tipo_Id = CInt(row("Tipo_Id"))
        _RegFactura.SubDoc_id = CInt(row("SubDoc_id"))
        _RegFactura.Bodega_Id = CInt(row("Bodega_Id"))
        _RegFactura.Cliente_Id = CInt(row("Cliente_Id"))
        _RegFactura.Operacion_id = CInt(row("Operacion_id"))
        _RegFactura.Cierre_id = CInt(row("Cierre_id"))
        _RegFactura.Usuario_Id = CInt(row("Usuario_Id"))
        _RegFactura.Vendedor_Id = CInt(row("Vendedor_Id"))
        _RegFactura.Fecha = CDate(row("Factura_Fecha"))
        _RegFactura.Articulos = CDbl(row("Factura_Articulos"))
        _RegFactura.Cliente = CStr(row("Factura_Cliente"))
        ' Puntos is read as Decimal, while the other amounts are read as Double.
        _RegFactura.Puntos = CDec(row("Factura_Puntos"))
        _RegFactura.Costo = CDbl(row("Factura_Costo"))
        _RegFactura.Exento = CDbl(row("Factura_Exento"))
        _RegFactura.Exento_Bruto = CDbl(row("Factura_Exento_Bruto"))
        _RegFactura.Gravado = CDbl(row("Factura_Gravado"))
        _RegFactura.Gravado_Bruto = CDbl(row("Factura_Gravado_Bruto"))
        _RegFactura.Subtotal = CDbl(row("Factura_Subtotal"))
        _RegFactura.Descuento = CDbl(row("Factura_Descuento"))
        _RegFactura.Impuesto = CDbl(row("Factura_Impuesto"))
        _RegFactura.Gasto = CDbl(row("Factura_Gasto"))
        _RegFactura.Total_Sin_Redondeo = CDbl(row("Factura_Total_Sin_Redondeo"))
        _RegFactura.Redondeo = CDbl(row("Factura_Redondeo"))
        _RegFactura.Total = CDbl(row("Factura_Total"))
        _RegFactura.Saldo = CDbl(row("Factura_Saldo"))
        _RegFactura.Porc_Desc_Global = CDbl(row("Factura_Porc_Desc_Global"))
        _RegFactura.AcumMonedero = CDbl(row("Factura_AcumMonedero"))
        _RegFactura.MonederoTarj_id = CStr(row("MonederoTarj_id"))
        _RegFactura.OnLine = CBool(row("Factura_OnLine"))
        _RegFactura.FP_Efectivo = CDbl(row("Factura_FP_Efectivo"))
        _RegFactura.FP_Tarjeta = CDbl(row("Factura_FP_Tarjeta"))
        _RegFactura.FP_Cheque = CDbl(row("Factura_FP_Cheque"))
        _RegFactura.FP_Monedero = CDbl(row("Factura_FP_Monedero"))
        _RegFactura.FP_NotaCredito = CDbl(row("Factura_FP_NotaCredito"))
        _RegFactura.FP_Cupon = CDbl(row("Factura_FP_Cupon"))
        _RegFactura.CF_Tarjeta_Id = CStr(row("CF_Tarjeta_Id"))

        row = Nothing
    End Sub

#End Region

    ''' <summary>
    ''' The item lines of the layaway keyed by _Cols (Emp_Id, TipoDoc_id, Suc_Id, Caja_Id,
    ''' Factura_Id), read as TFactura.List_Solo_Detail reads a document's lines, into _Data as
    ''' table "Detalle".
    ''' </summary>
    Public Function Obtiene_Articulos() As Boolean
        Dim oFactura As New TFactura(_Transaccion.Conexion, False)
        oFactura.Col.Emp_Id = _Cols.Emp_Id
        oFactura.Col.TipoDoc_id = _Cols.TipoDoc_id
        oFactura.Col.Suc_Id = _Cols.Suc_Id
        oFactura.Col.Caja_Id = _Cols.Caja_Id
        oFactura.Col.Factura_Id = _Cols.Factura_Id
        If oFactura.List_Solo_Detail() Then
            ' _Eof mirrors oFactura's. The detail table is copied because a DataTable can belong
            ' to only one DataSet, so adding oFactura's own table would throw.
            _Eof = oFactura.Eof
            Clear()
            _Data.Tables.Add(oFactura.Data.Tables("Detalle").Copy())
            Return True
        End If
        ' On failure _Data is left as it was, and the reason comes from oFactura.
        _MsgError = oFactura.MSG_Error
        Return False
    End Function

End Class
