' Records, edits, deletes and reads invoice returns through the data-access members inherited from
' TManagerTable. Insert takes header values from the first row of the "Encabezado" table and the
' original invoice type from the "Devolucion" table in _Data. It then runs every insertion step
' inside one transaction, committing only when all of them succeed and rolling back on the first
' failure. Modify, Remove, ListKey and List each build one statement on Factura_Devolucion,
' filtered by company, branch, register and return id taken from Col, so Col must hold those keys
' before they are called. These methods report failure by returning False with the reason in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES

Partial Public Class TDevolucion
    Inherits TManagerTable

    Private Const ClasificacionCXC As String = "CXC"

    ''' <summary>
    ''' Classification passed to Insertar_Cola_Documento when a return on a point-of-sale invoice is
    ''' queued for accounting.
    ''' </summary>
    Private Const ClasificacionConta As String = "CON"
    Private Const TipoFactura As String = "DEV"

    Private Const Factura_Origen_EXPRESS As String = "EX"
    Private Const Factura_Origen_ECOMMERCE As String = "EC"
    Private Const Factura_Origen_PickUp As String = "PU"

    ''' <summary>
    ''' Current return: Insert fills it from the header row, and Modify, Remove, ListKey and List
    ''' read their filter keys from it.
    ''' </summary>
    Private _Cols As New TRegDevolucion
    Private _RegFactura As New TRegFactura
    Private _Operacion_id As Integer
    Private _Cierre_id As Integer
    ''' <summary>
    ''' Register catalog built in the constructor on the same connection; the Caja property exposes
    ''' its Col.
    ''' </summary>
    Private _Caja As WELVAVEX.Catalogos.TCaja
    Private _RegCaja As WELVAVEX.AccesoTablas.TRegCaja
    ''' <summary>
    ''' Read by Insertar_Cola_FE as the document type written to the contingency queue.
    ''' </summary>
    Private _TipoDoc_Id As Integer
    ''' <summary>
    ''' Read by Insert as the return id handed to Insertar_Cola_FE.
    ''' </summary>
    Private _Dev_Id As Long
    Private _ParamSuc As Welvavex.Parametros.TParametrosSucursal


    ''' <summary>
    ''' Exposed through Sincroniza and False until set.
    ''' </summary>
    Private Sincronizacion As Boolean = False

    ''' <summary>
    ''' Hands the connection to the base class and builds the register catalog on that same
    ''' connection.
    ''' </summary>
    Public Sub New(pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Caja = New WELVAVEX.Catalogos.TCaja(pConexion)
    End Sub

    Public Property Col() As TRegDevolucion
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegDevolucion)
            _Cols = value
        End Set
    End Property

    Public Property RegFactura() As TRegFactura
        Get
            Return _RegFactura
        End Get
        Set(ByVal value As TRegFactura)
            _RegFactura = value
        End Set
    End Property

    Public ReadOnly Property Caja() As WELVAVEX.AccesoTablas.TRegCaja
        Get
            Return _Caja.Col
        End Get
    End Property

    Public Property Sincroniza() As Boolean
        Get
            Return Sincronizacion
        End Get
        Set(ByVal value As Boolean)
            Sincronizacion = value
        End Set
    End Property


    ''' <summary>
    ''' Runs every step on the transaction begun here, so all rows written for one return are
    ''' committed together or not at all. Any exception after BeginTransaction, including a missing
    ''' header row or an uncastable TipoDoc_Factura, reaches the catch and rolls back.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            '...........Iniciar la transaccion...........
            _Transaccion.BeginTransaction()
            '------------------------------------------
            Dim rowEncabezado As DataRow
            ' Only the first header row is used; an empty Encabezado table throws here and the
            ' catch rolls back.
            rowEncabezado = _Data.Tables.Item("Encabezado").Rows(0)
            'Insertando Devolucion.
            _Cols.Emp_Id = rowEncabezado("Emp_Id")
            _Cols.TipoDoc_id = rowEncabezado("TipoDoc_id")
            _Cols.Suc_Id = rowEncabezado("Suc_Id")
            _Cols.Caja_Id = rowEncabezado("Caja_Id")
            _Cols.Factura_Id = rowEncabezado("Factura_Id")
            _Cols.Fecha = rowEncabezado("Fecha")
            _Cols.Usuario_Id = rowEncabezado("Usuario_Id")

            '----- Determinar TipoDoc_Factura ----
            Dim TT_Factura As TTipoDoc = CType(_Data.Tables("Devolucion").Rows(0)("TipoDoc_Factura"), TTipoDoc)
            '-------------------------------------

            Dim vParam_General As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
            ' Parameters are loaded on the transaction's connection before any insert; their flags
            ' decide the receivable and accounting steps below.
            vParam_General.Load() 'Cargar Parametros

            '----- Insertar Encabezado -----
            If Not Insertar_Encabezado() Then
                ' Each step follows this pattern: a False return turns that step's _MsgError into
                ' an exception, so later steps never run and everything already written is rolled
                ' back.
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar Devolucion -----
            If Not Insertar_Devolucion() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar Detalle -----
            If Not Insertar_Detalle() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar Detalle de Impuestos -----
            If Not Insertar_Detalle_Impuestos() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar detalle de Descuento -----
            If Not Insertar_Detalle_Descuento() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar detalle de Servicio -----
            If Not Insertar_Detalle_Servicio() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar detalle de Servicio Impuesto -----
            If Not Insertar_Detalle_Servicio_Impuesto() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar Movimiento Inventario -----
            If Not Insertar_Movimiento_Inventario() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar detalle de Producto Laboratorio -----
            If Not Insertar_Detalle_Laboratorio() Then
                Throw New System.Exception(_MsgError)
            End If

            '-------------- Insertar observaciones ----------------
            If Not Insertar_Observaciones() Then
                Throw New System.Exception(_MsgError)
            End If

            '----- Insertar Anular Orden Express Devuelta -----
            If Not Anular_Orden_Express_Devuelta() Then
                Throw New System.Exception(_MsgError)
            End If

            ' Example: a FacturaDevolucion on a FacturaCredito invoice, with Transmitir_CXC_Auto
            ' False, Mantenimientos_Basicos_FAS True and Interfaz_Financiera WeldaRel, calls
            ' Insertar_Devolucion_CXC. Any other interface calls the SAP variant. Other return
            ' types skip this whole block.
            If _Cols.TipoDoc_id = TTipoDoc.FacturaDevolucion Or _Cols.TipoDoc_id = TTipoDoc.FacturaDevolucionConsumidorFinal Then

                '----- Insertar Recibo CXC -----
                If TT_Factura = TTipoDoc.FacturaCredito Then
                    ' When receivable transmission is automatic, no receivable record is written
                    ' here. Otherwise one is written only if Mantenimientos_Basicos_FAS is set.
                    If Not vParam_General.Param.Transmitir_CXC_Auto Then
                        If vParam_General.Param.Mantenimientos_Basicos_FAS Then
                            ' Any interface other than WeldaRel takes the SAP path.
                            If vParam_General.Param.Interfaz_Financiera = TTipoInterfaz.WeldaRel Then
                                'Interface WELDAREL
                                If Not Insertar_Devolucion_CXC() Then
                                    Throw New System.Exception(_MsgError)
                                End If
                            Else
                                'Interface SAP
                                If Not Insertar_Devolucion_CXC_SAP() Then
                                    Throw New System.Exception(_MsgError)
                                End If
                            End If
                        End If

                    End If
                ElseIf TT_Factura = TTipoDoc.FacturaDePV Then

                    '----- Insertar Devolucion_Conta -----
                    If vParam_General.Param.Transmitir_Conta_Auto Then
                        'Insertar Devolucion "Contabilidad" en la cola...
                        If Not Insertar_Cola_Documento(ClasificacionConta,
                                                       rowEncabezado("Bodega_Id"),
                                                       rowEncabezado("SubDoc_id")) Then
                            ' The accounting queue entry uses the header's Bodega_Id and SubDoc_id
                            ' and is written only when Transmitir_Conta_Auto is on.
                            Throw New System.Exception(_MsgError)
                        End If
                    End If

                End If
            End If

            '----- Si es una Factura electronica en Contigencia, insertarla en la tabla Cola ------
            If rowEncabezado("Factura_Num_Contingencia") > 0 Then
                ' Runs only when the header's Factura_Num_Contingencia is above zero.
                ' Insertar_Cola_FE writes Cola_Origen "PV" because the origin passed here is not
                ' "CE".
                If Not Insertar_Cola_FE("PV", _Dev_Id) Then
                    Throw New System.Exception(_MsgError)
                End If
            End If
            '-------------------------------------------------------------------------------------

            '----- Finally, save the entire process.
            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            ' The message is logged and kept in _MsgError before the rollback, so the caller still
            ' gets the reason after the transaction is undone.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message

            _Transaccion.RollBack()

            Return False
        End Try
    End Function


    ''' <summary>
    ''' Updates the invoice link, client, date and amounts from Col on the row matched by five key
    ''' filters. Unlike Insert, it begins no transaction of its own. TipoDoc_id is filtered with the
    ''' constant FacturaDevolucion rather than Col.TipoDoc_id.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            '----- Modificando Devolucion de Factura -----
            Dim Mt As New TUpdate(_Transaccion.Conexion)

            Mt.Table = "Factura_Devolucion"

            Mt.SetValue("Suc_Factura", New TValue(_Cols.Suc_Factura))
            Mt.SetValue("Caja_Factura", New TValue(_Cols.Caja_Factura))
            Mt.SetValue("Factura_Id", New TValue(_Cols.Factura_Id))

            Mt.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            Mt.SetValue("Devolucion_Fecha", New TValue(_Cols.Fecha))
            Mt.SetValue("Devolucion_Total", New TValue(_Cols.Total))
            Mt.SetValue("Devolucion_Saldo", New TValue(_Cols.Saldo))
            Mt.SetValue("Devolucion_Gastado", New TValue(_Cols.Gastado))

            Mt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Mt.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FacturaDevolucion))
            Mt.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Mt.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Mt.Where(New TField("Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))

            ' A failed Execute is logged under "Modify" with the statement's error text, while
            ' exceptions are logged with ex.Source.
            If Mt.Execute() Then
                Return True
            Else
                Call Save_Msg(Me, Mt.MSG_Error, "Modify")
                _MsgError = Mt.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes using the same five-key filter as Modify, including the constant FacturaDevolucion
    ''' document type. It begins no transaction of its own.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try
            '----- Eliminando Devolucion -----
            Dim Dt As New TDelete(_Transaccion.Conexion)

            Dt.Table = "Factura_Devolucion"

            Dt.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Dt.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FacturaDevolucion))
            Dt.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Dt.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Dt.Where(New TField("Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))

            If Dt.Execute() Then
                Return True
            Else
                ' A failed Execute is logged under "Delete", and its error text is kept in
                ' _MsgError.
                Call Save_Msg(Me, Dt.MSG_Error, "Delete")
                _MsgError = Dt.MSG_Error
                Return False
            End If


        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one return by its full key. On a hit, the result table is put in _Data and Record_Load
    ''' is called. On a miss, the method returns False with _Eof True and Col reset.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Qr As New TQuery(_Transaccion.Conexion)

            Qr.Selected(New TField("A", "Emp_Id"))
            Qr.Selected(New TField("A", "TipoDoc_id"))
            Qr.Selected(New TField("A", "Suc_Id"))
            Qr.Selected(New TField("A", "Caja_Id"))
            Qr.Selected(New TField("A", "Devolucion_Id"))
            Qr.Selected(New TField("A", "Suc_Factura"))
            Qr.Selected(New TField("A", "Caja_Factura"))
            Qr.Selected(New TField("A", "Factura_Id"))
            Qr.Selected(New TField("A", "Cliente_Id"))
            Qr.Selected(New TField("A", "Devolucion_Fecha"))
            Qr.Selected(New TField("A", "Devolucion_Total"))
            Qr.Selected(New TField("A", "Devolucion_Saldo"))
            Qr.Selected(New TField("A", "Devolucion_Gastado"))
            Qr.Selected(New TField("A", "TipoDoc_Factura"))
            ' Every returned row carries Factura_Clase as the constant 0.
            Qr.Selected(New TValue(0, "Factura_Clase")) 'Devoluciones solo pueden realizarse sobre Facturas de Clase "Factura" (Ventas).

            Qr.From(New TFrom("Factura_Devolucion", "A", True))

            Qr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qr.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FacturaDevolucion))
            Qr.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qr.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Qr.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))

            If Qr.Open Then
                ' An empty result also returns False, like a failed query. Only this branch sets
                ' _Eof to True, so callers can tell the two apart by checking _Eof.
                If Qr.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the query's table is added to _Data, not after it.
                    Call Clear()

                    _Data.Tables.Add(Qr.Data)
                    Call Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"

                    _Cols.Initialize()
                    Return False
                End If
            Else
                Call Save_Msg(Me, Qr.MSG_Error, "ListKey")
                _MsgError = Qr.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the same table and key filters as ListKey, without the TipoDoc_Factura and
    ''' Factura_Clase columns. It returns True even when no row matches and resets Col, so results
    ''' must be read from _Data rather than Col.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Qr As New TQuery(_Transaccion.Conexion)

            Qr.Selected(New TField("A", "Emp_Id"))
            Qr.Selected(New TField("A", "TipoDoc_id"))
            Qr.Selected(New TField("A", "Suc_Id"))
            Qr.Selected(New TField("A", "Caja_Id"))
            Qr.Selected(New TField("A", "Devolucion_Id"))
            Qr.Selected(New TField("A", "Suc_Factura"))
            Qr.Selected(New TField("A", "Caja_Factura"))
            Qr.Selected(New TField("A", "Factura_Id"))
            Qr.Selected(New TField("A", "Cliente_Id"))
            Qr.Selected(New TField("A", "Devolucion_Fecha"))
            Qr.Selected(New TField("A", "Devolucion_Total"))
            Qr.Selected(New TField("A", "Devolucion_Saldo"))
            Qr.Selected(New TField("A", "Devolucion_Gastado"))

            Qr.From(New TFrom("Factura_Devolucion", "A", True))

            Qr.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Qr.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.FacturaDevolucion))
            Qr.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Qr.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            Qr.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))

            If Qr.Open Then
                ' Example: RowCount 0 sets _Eof to True and RowCount 3 sets it to False. Either
                ' way the method returns True.
                _Eof = (Qr.RowCount <= 0)
                Call Clear()

                _Data.Tables.Add(Qr.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Call Save_Msg(Me, Qr.MSG_Error, "List")
                _MsgError = Qr.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one FE_Cola_Contingencia row for the return, taking company, branch, register,
    ''' sub-document and electronic identifiers from the header row. It runs on the connection of
    ''' the transaction opened by Insert and neither commits nor rolls back itself. On failure it
    ''' only sets _MsgError, prefixed with its own name, and leaves the rollback to Insert's catch.
    ''' </summary>
    Private Function Insertar_Cola_FE(ByVal pOrigen As String, ByVal pDevolucion_Id As Long) As Boolean
        Try
            '----- Insertar en Cola_Contingencia -----
            Dim it As New TInsert(_Transaccion.Conexion)
            Dim rowEncabezado As DataRow

            rowEncabezado = _Data.Tables.Item("Encabezado").Rows(0)

            it.Clear()

            it.Table = "FE_Cola_Contingencia"
            it.Into("Emp_Id", New TValue(rowEncabezado.Item("Emp_Id")))
            it.Into("Suc_Id", New TValue(rowEncabezado.Item("Suc_Id")))
            it.Into("Caja_Id", New TValue(rowEncabezado.Item("Caja_Id")))
            it.Into("TipoDoc_id", New TValue(_TipoDoc_Id))
            it.Into("SubDoc_id", New TValue(rowEncabezado.Item("SubDoc_id")))
            ' The return id passed in is stored in the Factura_Id column.
            it.Into("Factura_Id", New TValue(pDevolucion_Id))

            ' An origin of "CE" is stored as "FACTCEDI". Any other value, including the "PV" sent
            ' by Insert, is stored as "PV".
            If pOrigen = "CE" Then
                it.Into("Cola_Origen", New TValue("FACTCEDI"))
            Else
                it.Into("Cola_Origen", New TValue("PV"))
            End If

            ' The queue date and the last-send date are both set to the current time, and the
            ' attempt count starts at 0.
            it.Into("Cola_Fecha", New TValue(Now))
            it.Into("Cola_MSG_ERROR", New TValue("Contingencia generada en PV."))
            it.Into("Cola_Intento", New TValue(0))
            it.Into("Cola_Ultima_Envio", New TValue(Now))

            it.Into("Factura_Numero_Acceso", New TValue(rowEncabezado.Item("Factura_Numero_Acceso")))
            ' Factura_Identificador_FE is filled from the header's Factura_Numero_CAI column.
            it.Into("Factura_Identificador_FE", New TValue(rowEncabezado.Item("Factura_Numero_CAI")))

            ' A failed Execute is turned into an exception, so the catch builds the prefixed
            ' message from the statement's own error text.
            If Not it.Execute Then
                Throw New System.Exception(it.MSG_Error)
            End If


            Return True
        Catch ex As Exception
            _MsgError = "Insertar_Cola_FE " & ex.Message
            Return False
        End Try

    End Function

End Class
