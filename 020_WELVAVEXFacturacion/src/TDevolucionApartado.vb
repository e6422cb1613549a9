' Records a return against a layaway and reads back stored returns. The input arrives in _Data as
' tables named Encabezado, Devolucion, Detalle, Impuestos and Descuento, and becomes rows in
' Apartado_Encabezado, Ticket_Cola_Acumulados, Factura_Devolucion and the Apartado detail, tax and
' discount tables, followed by an inventory movement. Insertar_Encabezado must run first, because
' it fixes _Dev_Id and _TipoDoc_Id, and every later insert keys its rows with them. Insert wraps
' the whole sequence in its own transaction and rolls back on the first failing step, while
' Insertar lets the caller own the transaction. The query methods load either the return record
' into _Cols or the layaway header and detail into _RegFactura.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.AccesoTablas


''' <summary>
''' _Data, _Transaccion and _MsgError are reached through Me in this class, so they are inherited
''' instance members, and every query and write here runs on _Transaccion's connection.
''' </summary>
Public Class TDevolucionApartado
    Inherits TManagerTable


#Region "Miembros"
    Private Const ClasificacionCXC As String = "CXC"
    ''' <summary>
    ''' Passed by Insert as the classification when a return against a ticket is queued in
    ''' Fas_Cola_Documento.
    ''' </summary>
    Private Const ClasificacionConta As String = "CON"
    ''' <summary>
    ''' Insertar_Cola_Documento writes this value to Doc_Tipo for every queued return.
    ''' </summary>
    Public Const TipoFactura As String = "DEV"


    ''' <summary>
    ''' The return record. Insert and Insertar fill its key and date from the Encabezado row, and
    ''' Record_Load fills it from a Factura_Devolucion row. Its key fields drive GetNext_Identity,
    ''' Modify, Remove, ListKey, Exists and the one-argument header and detail lookups.
    ''' </summary>
    Private _Cols As New TRegDevolucion
    ''' <summary>
    ''' The layaway header that the Record_Load_Factura loaders fill. Its Detalle DataSet is
    ''' replaced by each Consulta_Detalle call. Crear_Tablas_Movimiento_Anulacion and ReImprimir
    ''' read it.
    ''' </summary>
    Private _RegFactura As New TRegFactura
    Private _Operacion_id As Integer
    Private _Cierre_id As Integer
    ''' <summary>
    ''' Created in the constructor. When a return has no source number, Insertar_Encabezado loads
    ''' this register and raises its Devolucion counter, and Modificar_Consecutivo_Devolucion writes
    ''' the counter back from this same object.
    ''' </summary>
    Private _Caja As WELVAVEX.Catalogos.TCaja
    ''' <summary>
    ''' Set only when a TCaja lookup succeeds, in Generar_Movimiento_Inventario_Anulacion or
    ''' Insertar_Movimiento_Inventario. If the lookup fails, it keeps whatever it held before, which
    ''' is Nothing on a new instance.
    ''' </summary>
    Private _RegCaja As TRegCaja
    ''' <summary>
    ''' Document type that Insertar_Encabezado chooses. The header, detail, tax, return and
    ''' accumulation rows reuse it, so all of them are filed under the same type.
    ''' </summary>
    Private _TipoDoc_Id As Integer
    ''' <summary>
    ''' Return number that Insertar_Encabezado chooses. It becomes Factura_Id in the Apartado
    ''' tables, Devolucion_Id in Factura_Devolucion and Doc_Id in the document queue, and this
    ''' shared value links those rows.
    ''' </summary>
    Private _Dev_Id As Long
    ''' <summary>
    ''' Branch parameters. Insertar_Detalle creates a new instance without loading it.
    ''' Insertar_Movimiento_Inventario creates and loads one before Crear_Tablas_Movimiento reads
    ''' Bodega_Danado and the default movement types from it.
    ''' </summary>
    Private _ParamSuc As Welvavex.Parametros.TParametrosSucursal
    ''' <summary>
    ''' When True, Insertar_Detalle also cancels the source layaway after writing the detail rows,
    ''' inside the same sequence of writes.
    ''' </summary>
    Private Sincronizacion As Boolean = False

#End Region

#Region "Constructor"
    ''' <summary>
    ''' The connection goes both to the base class and to the register object that
    ''' Insertar_Encabezado later uses for numbering.
    ''' </summary>
    Sub New(ByVal pConexion As WELVAVEX.AccesoDatos.Acceso_Generico)
        MyBase.New(pConexion)
        _Caja = New WELVAVEX.Catalogos.TCaja(pConexion)
    End Sub
#End Region

#Region "Propiedades"
    Public Property Col() As TRegDevolucion
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegDevolucion)
            _Cols = Value
        End Set
    End Property


    Public Property RegFactura() As TRegFactura
        Get
            RegFactura = _RegFactura
        End Get
        Set(ByVal Value As TRegFactura)
            _RegFactura = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the current Col of _Caja. After an insert without a source number, this is the
    ''' register with its Devolucion counter already raised.
    ''' </summary>
    Public ReadOnly Property Caja() As TRegCaja
        Get
            Caja = _Caja.Col
        End Get
    End Property

    ''' <summary>
    ''' Must be set before Insert or Insertar, because Insertar_Detalle reads it while the rows are
    ''' being written.
    ''' </summary>
    Public Property Sincroniza As Boolean
        Get
            Sincroniza = Sincronizacion
        End Get
        Set(ByVal value As Boolean)
            Sincronizacion = value
        End Set
    End Property

#End Region

#Region "Metodos Generador y Destructor"
    ''' <summary>
    ''' Copies the first row of _Data's first table into _Cols. ListKey and List_Devolucion_Nota
    ''' call it only after putting their query result into that slot.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.TipoDoc_id = .Item("TipoDoc_id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Caja_Id = .Item("Caja_Id")
            _Cols.Devolucion_Id = .Item("Devolucion_Id")
            ' Nullable columns become an empty string when DBNull. IIf evaluates both arguments,
            ' which does no harm here because reading a DBNull item does not throw.
            _Cols.Suc_Factura = IIf(Not IsDBNull(.Item("Suc_Factura")), .Item("Suc_Factura"), "")
            _Cols.Caja_Factura = IIf(Not IsDBNull(.Item("Caja_Factura")), .Item("Caja_Factura"), "")
            _Cols.Factura_Id = .Item("Factura_Id")
            _Cols.Cliente_Id = .Item("Cliente_Id")
            _Cols.Fecha = IIf(Not IsDBNull(.Item("Devolucion_Fecha")), .Item("Devolucion_Fecha"), "")
            _Cols.Total = IIf(Not IsDBNull(.Item("Devolucion_Total")), .Item("Devolucion_Total"), "")
            _Cols.Saldo = IIf(Not IsDBNull(.Item("Devolucion_Saldo")), .Item("Devolucion_Saldo"), "")
            _Cols.Gastado = IIf(Not IsDBNull(.Item("Devolucion_Gastado")), .Item("Devolucion_Gastado"), "")
        End With
    End Sub

    ''' <summary>
    ''' Next return number for one register: the highest Devolucion_id stored for the company,
    ''' branch and register under the return type, plus one. Example: a maximum of 41 gives 42.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim _Sql As New TQuery(_Transaccion.Conexion)

        _Sql.Selected(New TMax(New TField("A", "Devolucion_id"), "Maximo"))
        _Sql.From(New TFrom("Factura_Devolucion", "A", True))
        _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        ' Filters on the fixed return type, not on _Cols.TipoDoc_id, so rows stored under another
        ' type do not count toward the maximum.
        _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
        _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
        If _Sql.Open() Then
            ' MAX over no rows yields a single row holding NULL, so the first return of a register
            ' gets number 1. A failed query also falls back to 1.
            If IsDBNull(_Sql.Data.Rows(0).Item("Maximo")) Then
                GetNext_Identity = 1
            Else
                GetNext_Identity = _Sql.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            GetNext_Identity = 1
        End If

        Return GetNext_Identity
    End Function
#End Region

#Region "Metodos Generador y Destructor"
    ''' <summary>
    ''' Runs the full return inside a transaction that this method opens. Each step returns False
    ''' with _MsgError set. The step is turned into an exception, and the Catch block logs it, rolls
    ''' everything back and returns False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
            Me._Transaccion.BeginTransaction()
            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.TipoDoc_id = .Item("TipoDoc_id")
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Caja_Id = .Item("Caja_Id")
                _Cols.Factura_Id = .Item("Factura_Id")
                _Cols.Fecha = .Item("Fecha")
                ' The type of the source document, taken from the Devolucion row. It decides below
                ' whether receivables or accounting entries are made.
                Dim TipoDocFact As TTipoDoc = _Data.Tables("Devolucion").Rows(0).Item("TipoDoc_Factura")

                ' General parameters whose flags choose the receivables path or the accounting
                ' queue below.
                Dim _Param As New Welvavex.Parametros.TParametrosGeneral(_Transaccion.Conexion)
                _Param.Load()
                ' Order matters: Insertar_Encabezado sets _Dev_Id and _TipoDoc_Id, and every later
                ' insert uses them. The detail steps also need the header to exist under that
                ' number.
                If Not Insertar_Encabezado() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Devolucion() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle_Impuestos() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle_Descuento() Then Throw New Exception(Me._MsgError)
                ' Passes the source document type, so the layaway header and detail are looked up
                ' under the type they were stored with.
                If Not Generar_Movimiento_Inventario_Anulacion(.Item("Usuario_Id"), _Data.Tables("Devolucion").Rows(0).Item("TipoDoc_Factura")) Then Throw New Exception(Me._MsgError)
                ' Extra entries are made only for returns and credit notes. Example: a return
                ' against a Factura, with Transmitir_CXC_Auto off, Mantenimientos_Basicos_FAS on
                ' and Interfaz_Financiera equal to 0, is copied to receivables. A return against a
                ' Ticket with Transmitir_Conta_Auto on gets a queue row instead.
                If _Cols.TipoDoc_id = TTipoDoc.Devolucion Or _Cols.TipoDoc_id = TTipoDoc.NotaCredito Then

                    If TipoDocFact = TTipoDoc.Factura Then
                        If Not _Param.Param.Transmitir_CXC_Auto Then
                            If _Param.Param.Mantenimientos_Basicos_FAS Then
                                If _Param.Param.Interfaz_Financiera = 0 Then
                                    If Not Insertar_Devolucion_CXC() Then Throw New Exception(Me._MsgError)
                                End If
                            End If
                        End If
                    ElseIf TipoDocFact = TTipoDoc.Ticket Then
                        If _Param.Param.Transmitir_Conta_Auto Then
                            ' The queue row takes the warehouse and subdocument from the
                            ' Encabezado row and is classified with ClasificacionConta.
                            If Not Insertar_Cola_Documento(ClasificacionConta, .Item("Bodega_id"), .Item("SubDoc_id")) Then Throw New Exception(Me._MsgError)
                        End If

                    End If
                End If

                ' Commit comes only after every step has succeeded, so a partial return is never
                ' kept.
                Me._Transaccion.Commit()
                Insert = True
            End With
        Catch ex As Exception
            ' The message is logged before the rollback, and it stays in _MsgError for the caller
            ' to read.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Me._Transaccion.RollBack()
            Insert = False
        End Try
    End Function

    ''' <summary>
    ''' When the register's invoice and layaway warehouses differ, reloads the original layaway and
    ''' posts a receipt that moves its goods from the layaway warehouse back to the invoice
    ''' warehouse. When both warehouses are the same, it returns True without any movement.
    ''' </summary>
    Protected Function Generar_Movimiento_Inventario_Anulacion(ByVal pUsuario_id As Long, ByVal pTipoDocumento As Integer) As Boolean
        Dim Mov As WELVAVEX.Inventario.TMovimiento
        Dim Movimiento As DataSet
        Dim _Cierre As Boolean
        Try

            ' A separate register lookup feeds _RegCaja. The _Caja field stays untouched, so the
            ' numbering in Insertar_Encabezado is not affected.
            Dim _Param_Caja As New WELVAVEX.Catalogos.TCaja(Me._Transaccion.Conexion)
            _Param_Caja.Col.Emp_Id = _Cols.Emp_Id
            _Param_Caja.Col.Suc_Id = _Cols.Suc_Id
            _Param_Caja.Col.Caja_Id = _Cols.Caja_Id
            If _Param_Caja.ListKey Then
                _RegCaja = _Param_Caja.Col
            End If

            If _RegCaja.Bodega_Factura <> _RegCaja.Bodega_Apartado Then
                _Cierre = False
                ' The two-argument header lookup keys on the Devolucion row's source branch,
                ' register and number, together with the given type. It fills _RegFactura and
                ' leaves _Data intact, which Insert still needs afterwards.
                If Consulta_Encabezado("Apartado_Encabezado", pTipoDocumento) Then
                    ' The detail query fills _RegFactura.Detalle with a table named Detalle, which
                    ' is the table the movement builder iterates. _Cierre is set from the header
                    ' lookup alone.
                    Consulta_Detalle("Apartado_Detalle", pTipoDocumento)
                    _Cierre = True
                End If

                If _Cierre Then
                    Mov = New WELVAVEX.Inventario.TMovimiento(Me._Transaccion.Conexion, True)
                    Movimiento = Crear_Tablas_Movimiento_Anulacion(pUsuario_id)
                    Mov.Data = Movimiento
                    ' Returns the movement's own result from Aplicar_Recibir, so a failure there
                    ' fails Insert.
                    Return Mov.Aplicar_Recibir(True)
                Else
                    _MsgError = "No hay detalle"
                    Return False
                End If

            Else
                Return True
            End If


        Catch ex As Exception
            ' The message is prefixed with "Recibo" so that errors from this step can be told
            ' apart in Insert's log.
            _MsgError = "Recibo " & ex.Message
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Builds the receipt movement DataSet with one Encabezado row and one Detalle row per layaway
    ''' detail line. Goods go from the register's Bodega_Apartado to its Bodega_Factura within the
    ''' same branch, with type Recibo and adjustment Cambio.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento_Anulacion(ByVal pUsuario_id As Long) As DataSet
        Dim _DS As New DataSet("Movimientos")
        Dim _Encabezado As DataTable
        Dim _Detalle As DataTable
        Dim DR_Detalle As DataRow = Nothing
        Dim DR_Encabezado As DataRow = Nothing
        Dim DR_Dev As DataRow = Nothing
        Dim _Articulo As New WELVAVEX.Catalogos.TArticuloXSucursal(_Transaccion.Conexion)

        _Encabezado = GenerarTablaEncabezado()
        _Detalle = GenerarTablaDetalle()
        Dim _linea As Integer = 0
        DR_Encabezado = _Encabezado.NewRow
        DR_Encabezado("Emp_Id") = RegFactura.Emp_Id
        DR_Encabezado("Suc_Id") = RegFactura.Suc_Id
        DR_Encabezado("Bodega_Id") = Me._RegCaja.Bodega_Apartado
        ' Mov_Id is 0 here, and the unused date fields get a fixed early date rather than DBNull.
        DR_Encabezado("Mov_Id") = 0
        DR_Encabezado("Tipo_Id") = TTipoMovInv.Recibo
        DR_Encabezado("Usuario_Id") = pUsuario_id

        DR_Encabezado("Suc_Destino") = RegFactura.Suc_Id
        DR_Encabezado("Bodega_Destino") = Me._RegCaja.Bodega_Factura
        DR_Encabezado("Mov_Tipo_Ajuste") = WELVAVEX.AccesoTablas.TTipoAjusteMov.Cambio


        DR_Encabezado("Mov_Fecha") = Now
        DR_Encabezado("Mov_Fecha_Aplicado") = Now
        DR_Encabezado("Mov_Fecha_Anulado") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Despachado") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Impreso") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Recibido") = Now

        DR_Encabezado("Mov_Subtotal") = 0
        DR_Encabezado("Mov_Total") = 0
        DR_Encabezado("Mov_Precio_Total") = 0
        DR_Encabezado("Mov_Comentario") = "Generado a partir de Anulacion de Apartado"
        DR_Encabezado("Mov_Estado") = "RE"
        DR_Encabezado("Mov_Utilizado") = 0
        DR_Encabezado("Mov_Interbodega") = 1
        DR_Encabezado("Mov_Aplicar_Consignacion") = 0
        DR_Encabezado("Mov_Usuario_Aplica") = pUsuario_id
        DR_Encabezado("Mov_Usuario_Anula") = 0
        DR_Encabezado("Mov_Usuario_Recibe") = pUsuario_id
        ' The two running subtotals split lines by whether they carry tax. They are added together
        ' at the end, so the split does not change Mov_Subtotal or Mov_Total.
        Dim SubtotalExento As Double
        Dim subtotalGrabado As Double
        ' Reads the table that the two-argument Consulta_Detalle names Detalle. The one-argument
        ' version leaves the table name as the query returned it.
        For Each DR_Dev In RegFactura.Detalle.Tables("Detalle").Rows
            _Articulo.Col.Emp_Id = _RegFactura.Emp_Id
            _Articulo.Col.Suc_Id = _RegFactura.Suc_Id
            ' Sets the article key for the lookup further down that chooses the unit cost.
            _Articulo.Col.Articulo_Id = DR_Dev("Articulo_Id")

            ' Detail lines are numbered 1, 2, 3 in row order, regardless of the layaway's own
            ' Detalle_Id values.
            _linea = _linea + 1
            DR_Detalle = _Detalle.NewRow
            DR_Detalle("Emp_Id") = RegFactura.Emp_Id
            DR_Detalle("Suc_Id") = RegFactura.Suc_Id
            DR_Detalle("Bodega_Id") = Me._RegCaja.Bodega_Apartado
            DR_Detalle("Mov_Id") = 0
            DR_Detalle("Detalle_Id") = _linea
            DR_Detalle("Articulo_Id") = DR_Dev("Articulo_Id")
            DR_Detalle("Detalle_Fecha") = Now
            DR_Detalle("Detalle_Bulto") = 0
            DR_Detalle("Detalle_Cantidad") = DR_Dev("Detalle_Cantidad")
            DR_Detalle("Detalle_Cantidad_Consignacion") = 0
            DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Detalle_Cantidad")
            DR_Detalle("Detalle_Costo_Bruto_Unitario") = DR_Dev("Detalle_Costo_Unitario")
            If DR_Dev("Detalle_Impuesto_Monto") > 0 Then
                ' Each line adds (price minus discount) times quantity. Example: price 10,
                ' discount 2 and quantity 3 add 24 to one of the two subtotals.
                SubtotalExento = SubtotalExento + ((DR_Dev("Detalle_Precio_Unitario") - DR_Dev("Detalle_Descuento_Monto")) * DR_Dev("Detalle_Cantidad"))
            Else
                subtotalGrabado = subtotalGrabado + ((DR_Dev("Detalle_Precio_Unitario") - DR_Dev("Detalle_Descuento_Monto")) * DR_Dev("Detalle_Cantidad"))
            End If

            ' The price total ignores discounts. In the same example, price 10 and quantity 3 add
            ' 30, while the subtotal gets 24.
            DR_Encabezado("Mov_Precio_Total") = DR_Encabezado("Mov_Precio_Total") + (DR_Dev("Detalle_Precio_Unitario") * DR_Dev("Detalle_Cantidad"))
            ' Unit cost prefers the article's current cost at the branch and falls back to the
            ' stored cost when the article is not found. The gross cost always uses the stored
            ' cost. Example: quantity 3, stored cost 8 and current cost 9 give unit cost 9,
            ' gross cost 8 and subtotal 27.
            If _Articulo.ListKey Then
                DR_Detalle("Detalle_Costo_Unitario") = _Articulo.Col.Costo_Actual
            Else
                DR_Detalle("Detalle_Costo_Unitario") = DR_Dev("Detalle_Costo_Unitario")
            End If
            DR_Detalle("Detalle_Precio_Unitario") = DR_Dev("Detalle_Precio_Unitario")
            DR_Detalle("Detalle_SubTotal") = DR_Dev("Detalle_Cantidad") * DR_Detalle("Detalle_Costo_Unitario")
            DR_Detalle("Detalle_Costo_Unitario_Ant") = 0
            DR_Detalle("Detalle_Costo_Bruto_Anterior") = 0
            DR_Detalle("Detalle_Estado") = "RE"


            _Detalle.Rows.Add(DR_Detalle)
        Next
        ' Both header totals are set only after the loop, and the header row is added after them,
        ' so it holds the final sums.
        DR_Encabezado("Mov_Subtotal") = subtotalGrabado + SubtotalExento
        DR_Encabezado("Mov_Total") = subtotalGrabado + SubtotalExento


        _Encabezado.Rows.Add(DR_Encabezado)


        _DS.Tables.Add(_Encabezado)
        _DS.Tables.Add(_Detalle)

        Return _DS

    End Function


    ''' <summary>
    ''' Loads the layaway detail lines, joined to Articulo_Info on the same company and article, so
    ''' lines whose article is missing there are left out. Returns True only when at least one line
    ''' is found.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String, ByVal pTipoDocumento As Integer) As Boolean
        Dim _Sql As New TQuery(Me._Transaccion.Conexion)

        Try
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "TipoDoc_id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Caja_Id"))
            _Sql.Selected(New TField("A", "Factura_Id"))
            _Sql.Selected(New TField("A", "Detalle_Id"))
            _Sql.Selected(New TField("A", "Articulo_Id"))
            _Sql.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("A", "Detalle_Fecha"))
            _Sql.Selected(New TField("A", "Detalle_Cantidad"))
            _Sql.Selected(New TField("A", "Detalle_Saldo"))
            _Sql.Selected(New TField("A", "Detalle_Costo_Unitario"))
            _Sql.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _Sql.Selected(New TField("A", "Detalle_Descuento_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Descuento_Porc"))
            _Sql.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            _Sql.Selected(New TField("A", "Detalle_Gasto_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Puntaje"))
            _Sql.Selected(New TField("A", "Detalle_Total"))
            _Sql.Selected(New TField("A", "Detalle_AcumMonedero"))
            _Sql.Selected(New TField("A", "Detalle_PorcMonedero"))
            _Sql.Selected(New TField("A", "Detalle_Regalo"))
            _Sql.From(New TFrom(pTabla, "A", True))
            _Sql.From(New TFrom("Articulo_Info", "B", True))
            ' Company, source branch, register and number come from the Devolucion row, in the
            ' same way as the two-argument header lookup, so header and detail describe the same
            ' layaway.
            _Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Emp_Id")))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDocumento))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Suc_Factura")))
            _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Caja_Factura")))
            _Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Factura_Id")))
            _Sql.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            If _Sql.Open Then
                ' Replaces any earlier detail DataSet. Naming the table Detalle is what lets
                ' Crear_Tablas_Movimiento_Anulacion find it.
                _RegFactura.Detalle = New DataSet
                _Sql.Data.TableName = "Detalle"
                _RegFactura.Detalle.Tables.Add(_Sql.Data)
                Return _Sql.RowCount > 0
            Else
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Same header, return and detail writes as Insert, but the inventory step follows the
    ''' subdocument's behaviour, and no receivables or queue entries are made. With pTransaccion
    ''' False, the caller owns the transaction and its commit.
    ''' </summary>
    Public Function Insertar(ByVal pTransaccion As Boolean) As Boolean
        Try
            If pTransaccion Then
                Me._Transaccion.BeginTransaction()
            End If
            With _Data.Tables("Encabezado").Rows(0)
                _Cols.Emp_Id = .Item("Emp_Id")
                _Cols.TipoDoc_id = .Item("TipoDoc_id")
                _Cols.Suc_Id = .Item("Suc_Id")
                _Cols.Caja_Id = .Item("Caja_Id")
                _Cols.Factura_Id = .Item("Factura_Id")
                _Cols.Fecha = .Item("Fecha")


                Dim TipoDocFact As TTipoDoc = _Data.Tables("Devolucion").Rows(0).Item("TipoDoc_Factura")
                Dim _Param As TRegParamEmpresa = Nothing
                Dim _Param_Empresa As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
                If _Param_Empresa.Load(_Cols.Emp_Id) Then
                    _Param = _Param_Empresa.Param
                End If

                If Not Insertar_Encabezado() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Devolucion() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle_Impuestos() Then Throw New Exception(Me._MsgError)
                If Not Insertar_Detalle_Descuento() Then Throw New Exception(Me._MsgError)
                ' Uses the subdocument-driven movement, not the layaway-warehouse transfer that
                ' Insert applies.
                If Not Insertar_Movimiento_Inventario() Then Throw New Exception(Me._MsgError)
                If pTransaccion Then
                    Me._Transaccion.Commit()
                End If

                Return True
            End With
        Catch ex As Exception
            ' Failures are rethrown with the same message, and nothing is rolled back here. The
            ' caller that sees the exception must end the transaction.
            Throw New Exception(ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Chooses the return's number and type and writes the header and accumulation rows. A
    ''' Factura_Id of -1 takes the next number from the register's Devolucion counter and files the
    ''' return as NotaCredito. Any other value reuses the Encabezado's Factura_Id and TipoDoc_id.
    ''' </summary>
    Protected Function Insertar_Encabezado() As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Dim _Tabla As String
        Try
            With _Data.Tables("Encabezado").Rows(0)
                If .Item("Factura_Id") = -1 Then
                    _Caja.Col.Emp_Id = .Item("Emp_Id")
                    _Caja.Col.Suc_Id = .Item("Suc_Id")
                    _Caja.Col.Caja_Id = .Item("Caja_Id")
                    If Not _Caja.ListKey() Then Throw New Exception(_Caja.MSG_Error)
                    ' Example: a counter of 17 gives return number 18, and the counter is then
                    ' stored as 18, so the next such return gets 19.
                    _Dev_Id = _Caja.Col.Devolucion + 1
                    _TipoDoc_Id = TTipoDoc.NotaCredito
                    _Caja.Col.Devolucion = _Caja.Col.Devolucion + 1
                    ' The raised counter is written before the header insert. A failure after this
                    ' point leaves the counter raised unless the transaction is rolled back.
                    If Not Modificar_Consecutivo_Devolucion() Then Throw New Exception(Me._MsgError)
                Else
                    _Dev_Id = .Item("Factura_Id")
                    _TipoDoc_Id = .Item("TipoDoc_id")
                End If

                ' Amounts, counts and costs are stored negated, so the return reverses the layaway
                ' figures. Example: Total 150 is stored as -150 and Articulos 3 as -3.
                _Tabla = "Apartado_Encabezado"
                _Sql.Table = _Tabla

                _Sql.Into("Emp_Id", New TValue(.Item("Emp_Id")))
                _Sql.Into("TipoDoc_id", New TValue(_TipoDoc_Id))
                _Sql.Into("Suc_Id", New TValue(.Item("Suc_Id")))
                _Sql.Into("Caja_Id", New TValue(.Item("Caja_Id")))
                _Sql.Into("Factura_Id", New TValue(_Dev_Id))
                ' Tipo_Id is written with the same value as TipoDoc_id.
                _Sql.Into("Tipo_Id", New TValue(_TipoDoc_Id))
                _Sql.Into("SubDoc_id", New TValue(.Item("SubDoc_id")))
                _Sql.Into("Bodega_Id", New TValue(.Item("Bodega_Id")))
                _Sql.Into("Cliente_Id", New TValue(.Item("Cliente_Id")))
                _Sql.Into("Operacion_id", New TValue(.Item("Operacion_id")))
                _Sql.Into("Cierre_id", New TValue(.Item("Cierre_id")))
                _Sql.Into("Usuario_Id", New TValue(.Item("Usuario_Id")))
                _Sql.Into("Vendedor_Id", New TValue(.Item("Vendedor_Id")))
                _Sql.Into("Factura_Fecha", New TValue(.Item("Fecha")))
                _Sql.Into("Factura_Articulos", New TValue(.Item("Articulos") * -1))
                _Sql.Into("Factura_Cliente", New TValue(.Item("Cliente")))
                _Sql.Into("Factura_Puntos", New TValue(.Item("Puntos") * -1))
                _Sql.Into("Factura_Costo", New TValue(.Item("Costo") * -1))
                _Sql.Into("Factura_Costo_Dolar", New TValue(.Item("Costo_Dolar") * -1))
                _Sql.Into("Factura_Exento", New TValue(.Item("Exento") * -1))
                _Sql.Into("Factura_Exento_Bruto", New TValue(.Item("Exento_Bruto") * -1))
                _Sql.Into("Factura_Gravado", New TValue(.Item("Gravado") * -1))
                _Sql.Into("Factura_Gravado_Bruto", New TValue(.Item("Gravado_Bruto") * -1))
                _Sql.Into("Factura_Subtotal", New TValue(.Item("Subtotal") * -1))
                _Sql.Into("Factura_Descuento", New TValue(.Item("Descuento") * -1))
                ' The gravado and exento discount columns are optional in the Encabezado table. A
                ' missing column throws on Item, and the empty Catch skips it. If
                ' Descuento_Gravado is missing, neither column is added.
                Try
                    _Sql.Into("Factura_Descuento_Gravado", New TValue(.Item("Descuento_Gravado") * -1))
                    _Sql.Into("Factura_Descuento_Exento", New TValue(.Item("Descuento_Exento") * -1))
                Catch ex As Exception

                End Try

                _Sql.Into("Factura_Impuesto", New TValue(.Item("Impuesto") * -1))
                _Sql.Into("Factura_Gasto", New TValue(.Item("Gasto") * -1))
                _Sql.Into("Factura_Total_Sin_Redondeo", New TValue(.Item("Total_Sin_Redondeo") * -1))
                _Sql.Into("Factura_Total", New TValue(.Item("Total") * -1))
                _Sql.Into("Factura_Saldo", New TValue(.Item("Saldo") * -1))
                ' The percentage, the payment-method fields, Factura_Origen and Redondeo are
                ' copied with their sign unchanged.
                _Sql.Into("Factura_Porc_Desc_Global", New TValue(.Item("Porcentaje_Descuento_Global")))
                _Sql.Into("Factura_AcumMonedero", New TValue(.Item("AcumMonedero") * -1))
                _Sql.Into("MonederoTarj_id", New TValue(.Item("MonederoTarj_id")))
                _Sql.Into("Factura_OnLine", New TValue(.Item("OnLine")))
                _Sql.Into("Factura_FP_Efectivo", New TValue(.Item("FP_Efectivo")))
                _Sql.Into("Factura_FP_Tarjeta", New TValue(.Item("FP_Tarjeta")))
                _Sql.Into("Factura_FP_Cheque", New TValue(.Item("FP_Cheque")))
                _Sql.Into("Factura_FP_Monedero", New TValue(.Item("FP_Monedero")))
                _Sql.Into("Factura_FP_NotaCredito", New TValue(.Item("FP_NotaCredito")))
                _Sql.Into("Factura_FP_Cupon", New TValue(.Item("FP_Cupon")))
                _Sql.Into("Factura_FP_Puntos", New TValue(.Item("FP_Puntos")))
                _Sql.Into("Factura_Origen", New TValue(.Item("Factura_Origen")))
                _Sql.Into("Factura_Cedi", New TValue(False))
                _Sql.Into("PreFactura_id", New TValue(0))
                _Sql.Into("Factura_Redondeo", New TValue(.Item("Redondeo")))

                _Sql.Into("Factura_Cambio_Efectivo", New TValue(.Item("Factura_Cambio_Efectivo")))
                ' The error text includes the generated SQL, so the failing statement appears in
                ' the logged message.
                If Not _Sql.Execute Then
                    _MsgError = "Encabezado " & _Sql.MSG_Error & _Sql.SQL
                    Return False
                Else
                    ' The same TInsert object is cleared and reused for the second table.
                    _Sql.Clear()

                    ' Adds a Ticket_Cola_Acumulados row with the same number and type, marked
                    ' Factura_Aplicada False.
                    _Tabla = "Ticket_Cola_Acumulados"
                    _Sql.Table = _Tabla
                    _Sql.Into("Emp_Id", New TValue(.Item("Emp_Id")))
                    _Sql.Into("Suc_Id", New TValue(.Item("Suc_Id")))
                    _Sql.Into("Caja_Id", New TValue(.Item("Caja_Id")))
                    _Sql.Into("Factura_Id", New TValue(_Dev_Id))
                    _Sql.Into("Factura_Tipo", New TValue(_TipoDoc_Id))
                    _Sql.Into("Cierre_Id", New TValue(.Item("Cierre_Id")))

                    _Sql.Into("Factura_Aplicada", New TValue(False))
                    _Sql.Into("Factura_Fecha", New TValue(.Item("Fecha")))

                    If Not _Sql.Execute Then
                        _MsgError = _Sql.MSG_Error
                        Return False
                    End If
                End If
                Return True
            End With
        Catch ex As Exception
            _MsgError = "Encabezado " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Apartado_Detalle row per Detalle row under the return's number and type, numbered
    ''' 1 to n in row order. It then cancels the source layaway when synchronization is on. Stops at
    ''' the first failed insert.
    ''' </summary>
    Protected Function Insertar_Detalle() As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Dim _Sql_Update As New TUpdate(Me._Transaccion.Conexion)
        Dim _Fila As DataRow
        Dim _Tabla As String
        Dim _Registro As DataRow
        Dim _Cola_Inventario As New WELVAVEX.Inventario.TColaInventario(Me._Transaccion.Conexion)

        Try
            ' The first Devolucion row identifies the source layaway for the cancellation below.
            _Registro = _Data.Tables("Devolucion").Rows(0)

            _ParamSuc = New Welvavex.Parametros.TParametrosSucursal(Me._Transaccion.Conexion)
            Dim _Correl As Integer = 0
            For Each _Fila In _Data.Tables("Detalle").Rows
                _Sql.Clear()
                _Correl = _Correl + 1
                _Tabla = "Apartado_Detalle"
                _Sql.Table = _Tabla

                _Sql.Into("Emp_Id", New TValue(_Fila.Item("Emp_Id")))
                _Sql.Into("TipoDoc_id", New TValue(_TipoDoc_Id))
                _Sql.Into("Suc_Id", New TValue(_Fila.Item("Suc_Id")))
                _Sql.Into("Caja_Id", New TValue(_Fila.Item("Caja_Id")))
                _Sql.Into("Factura_Id", New TValue(_Dev_Id))
                _Sql.Into("Detalle_Id", New TValue(_Correl))
                _Sql.Into("Articulo_Id", New TValue(_Fila.Item("Articulo_Id")))
                _Sql.Into("Bodega_Id", New TValue(_Fila.Item("Bodega_Id")))
                _Sql.Into("Detalle_Fecha", New TValue(_Fila.Item("Fecha")))
                ' Checks each detail row's own Factura_Id. A row marked -1 takes Cantidad_Dev, and
                ' any other row takes Cantidad. Either way the quantity is negated, so
                ' Cantidad_Dev 2 is stored as -2.
                If _Fila.Item("Factura_Id") = -1 Then
                    _Sql.Into("Detalle_Cantidad", New TValue(_Fila.Item("Cantidad_Dev") * -1))
                Else
                    _Sql.Into("Detalle_Cantidad", New TValue(_Fila.Item("Cantidad") * -1))
                End If

                ' The balance starts at 0. Unit cost, price, discount, tax and the line total are
                ' copied with their sign unchanged, and only the quantity is negated.
                _Sql.Into("Detalle_Saldo", New TValue(0))
                _Sql.Into("Detalle_Costo_Unitario", New TValue(_Fila.Item("Costo_Unitario")))
                _Sql.Into("Detalle_Precio_Unitario", New TValue(_Fila.Item("Precio_Unitario")))
                _Sql.Into("Detalle_Descuento_Monto", New TValue(_Fila.Item("Descuento_Monto")))
                _Sql.Into("Detalle_Descuento_Porc", New TValue(_Fila.Item("Descuento_Porc")))
                _Sql.Into("Detalle_Impuesto_Monto", New TValue(_Fila.Item("Impuesto_Monto")))
                _Sql.Into("Detalle_Impuesto_Porc", New TValue(_Fila.Item("Impuesto_Porc")))
                _Sql.Into("Detalle_Gasto_Monto", New TValue(_Fila.Item("Gasto_Monto")))
                _Sql.Into("Detalle_Puntaje", New TValue(_Fila.Item("Puntaje")))
                _Sql.Into("Detalle_Total", New TValue(_Fila.Item("Total")))
                _Sql.Into("Detalle_AcumMonedero", New TValue(_Fila.Item("AcumMonedero")))
                _Sql.Into("Detalle_PorcMonedero", New TValue(_Fila.Item("PorcMonedero")))
                _Sql.Into("Detalle_Regalo", New TValue(_Fila.Item("Regalo")))
                _Sql.Into("Detalle_Costo_Unitario_Dolar", New TValue(_Fila.Item("Costo_Unitario_Dolar")))
                _Sql.Into("Detalle_Tipo_Cambio", New TValue(_Fila.Item("Tipo_Cambio")))
                _Sql.Into("Detalle_Articulo_Nombre", New TValue(_Fila.Item("Articulo_Nombre")))
                If Not _Sql.Execute Then
                    _MsgError = "Detalle " & _Sql.MSG_Error & " " & _Sql.SQL
                    Return False
                End If

            Next
            ' With synchronization on, the original layaway is cancelled here as well. Its
            ' type, branch, register and number come from the Devolucion row, and its
            ' company from _Cols. A failed cancellation records its message and the method
            ' returns False.
            If Sincronizacion Then

                Dim ApartadoEnc As New WELVAVEX.Facturacion.TApartadoEncabezado(Me._Transaccion.Conexion)
                ApartadoEnc.Col.Emp_Id = _Cols.Emp_Id
                ApartadoEnc.Col.TipoDoc_id = _Registro.Item("TipoDoc_Factura")
                ApartadoEnc.Col.Suc_Id = _Registro.Item("Suc_Factura")
                ApartadoEnc.Col.Caja_Id = _Registro.Item("Caja_Factura")
                ApartadoEnc.Col.Factura_Id = _Registro.Item("Factura_Id")

                If Not ApartadoEnc.Anulacion(False) Then
                    _MsgError = ApartadoEnc.MSG_Error
                    Return False
                End If
            End If
            Return True
        Catch ex As Exception
            _MsgError = "Detalle " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes one Apartado_Detalle_Impuestos row per Impuestos row. Lines are numbered 1 to n in
    ''' that table's own order, independent of the detail numbering.
    ''' </summary>
    Protected Function Insertar_Detalle_Impuestos() As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Dim _Fila As DataRow
        Dim _Tabla As String
        Dim _Linea As Integer
        Try
            _Linea = 0
            For Each _Fila In _Data.Tables("Impuestos").Rows
                _Sql.Clear()
                _Linea = _Linea + 1
                _Tabla = "Apartado_Detalle_Impuestos"
                _Sql.Table = _Tabla
                _Sql.Into("Emp_Id", New TValue(_Fila.Item("Emp_Id")))
                ' Uses the return's number and type from Insertar_Encabezado. Company, branch,
                ' register and article come from the tax row.
                _Sql.Into("TipoDoc_id", New TValue(_TipoDoc_Id))
                _Sql.Into("Suc_Id", New TValue(_Fila.Item("Suc_Id")))
                _Sql.Into("Caja_Id", New TValue(_Fila.Item("Caja_Id")))
                _Sql.Into("Factura_Id", New TValue(_Dev_Id))
                _Sql.Into("Detalle_Id", New TValue(_Linea))
                _Sql.Into("Articulo_Id", New TValue(_Fila.Item("Articulo_Id")))
                _Sql.Into("Impuesto_Id", New TValue(_Fila.Item("Impuesto_Id")))
                _Sql.Into("Impuesto_Porc", New TValue(_Fila.Item("Porc")))
                ' Cant and Precio are optional columns. If Cant is missing, neither is added.
                ' Precio is negated, so 12 is stored as -12.
                Try
                    _Sql.Into("Impuesto_Cant", New TValue(_Fila.Item("Cant")))
                    _Sql.Into("Impuesto_Precio", New TValue(_Fila.Item("Precio") * -1))
                Catch ex As Exception

                End Try
                If Not _Sql.Execute Then
                    _MsgError = "Impuestos " & _Sql.MSG_Error & " " & _Sql.SQL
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
    ''' Writes one Apartado_Detalle_Descuento row per Descuento row, numbered 1 to n in that table's
    ''' order, under the return's number.
    ''' </summary>
    Protected Function Insertar_Detalle_Descuento() As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Dim _Fila As DataRow
        Dim _Tabla As String
        Dim _Linea As Integer
        Try
            _Linea = 0
            For Each _Fila In _Data.Tables("Descuento").Rows
                _Sql.Clear()
                _Linea = _Linea + 1
                _Tabla = "Apartado_Detalle_Descuento"
                _Sql.Table = _Tabla
                _Sql.Into("Emp_Id", New TValue(_Fila.Item("Emp_Id")))
                ' The document type here comes from the discount row itself, while the tax and
                ' detail inserts use _TipoDoc_Id.
                _Sql.Into("TipoDoc_id", New TValue(_Fila.Item("TipoDoc_id")))
                _Sql.Into("Suc_Id", New TValue(_Fila.Item("Suc_Id")))
                _Sql.Into("Caja_Id", New TValue(_Fila.Item("Caja_Id")))
                _Sql.Into("Factura_Id", New TValue(_Dev_Id))
                _Sql.Into("Detalle_Id", New TValue(_Linea))
                _Sql.Into("Articulo_Id", New TValue(_Fila.Item("Articulo_Id")))
                _Sql.Into("Descuento_Id", New TValue(_Fila.Item("Descuento_Id")))
                _Sql.Into("Descuento_Nombre", New TValue(_Fila.Item("Nombre")))
                ' The discount amount is negated, so a Monto of 5 is stored as -5. The name and
                ' percentage are copied unchanged.
                _Sql.Into("Descuento_Monto", New TValue(_Fila.Item("Monto") * -1))
                _Sql.Into("Descuento_Porcentaje", New TValue(_Fila.Item("Porcentaje")))
                If Not _Sql.Execute Then
                    _MsgError = "Descuentos " & _Sql.MSG_Error & " " & _Sql.SQL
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
    ''' Writes the Factura_Devolucion row that links return number _Dev_Id to its source document:
    ''' TipoDoc_Factura, Suc_Factura, Caja_Factura and Factura_Id. Total, Saldo and Gastado are
    ''' stored with their sign unchanged.
    ''' </summary>
    Protected Function Insertar_Devolucion() As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Dim _Fila As DataRow
        Try
            For Each _Fila In _Data.Tables("Devolucion").Rows
                _Sql.Clear()


                _Sql.Table = "Factura_Devolucion"
                _Sql.Into("Emp_Id", New TValue(_Fila.Item("Emp_Id")))
                _Sql.Into("TipoDoc_id", New TValue(_TipoDoc_Id))
                _Sql.Into("Suc_Id", New TValue(_Fila.Item("Suc_Id")))
                _Sql.Into("Caja_Id", New TValue(_Fila.Item("Caja_Id")))
                _Sql.Into("Devolucion_Id", New TValue(_Dev_Id))
                _Sql.Into("TipoDoc_Factura", New TValue(_Fila.Item("TipoDoc_Factura")))
                _Sql.Into("Suc_Factura", New TValue(_Fila.Item("Suc_Factura")))
                _Sql.Into("Caja_Factura", New TValue(_Fila.Item("Caja_Factura")))
                _Sql.Into("Factura_Id", New TValue(_Fila.Item("Factura_Id")))
                _Sql.Into("Cliente_Id", New TValue(_Fila.Item("Cliente_Id")))
                _Sql.Into("Devolucion_Fecha", New TValue(_Fila.Item("Fecha")))
                _Sql.Into("Devolucion_Total", New TValue(_Fila.Item("Total")))
                _Sql.Into("Devolucion_Saldo", New TValue(_Fila.Item("Saldo")))
                _Sql.Into("Devolucion_Gastado", New TValue(_Fila.Item("Gastado")))

                ' The method returns on the first row's result, so only the first Devolucion row
                ' is written.
                If Not _Sql.Execute Then
                    _MsgError = "Devolucion " & _Sql.MSG_Error & _Sql.SQL
                    Return False
                Else
                    Return True
                End If
            Next
        Catch ex As Exception
            _MsgError = "Devolucion " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes _Caja.Col.Devolucion back to Caja_Devolucion for that company, branch and register.
    ''' It must follow the increment in Insertar_Encabezado. It runs on _Transaccion's connection,
    ''' like the other writes.
    ''' </summary>
    Private Function Modificar_Consecutivo_Devolucion() As Boolean
        Dim _Sql As New TUpdate(Me._Transaccion.Conexion)
        Try
            _Sql.Table = "Caja"
            _Sql.SetValue("Caja_Devolucion", New TValue(_Caja.Col.Devolucion))
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Emp_Id))
            _Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Suc_Id))
            _Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Caja.Col.Caja_Id))
            If _Sql.Execute Then
                Return True
            Else
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Hands the return to TInterface_CXC, together with the return number, for transfer to
    ''' receivables. Any exception becomes False with a prefixed message.
    ''' </summary>
    Protected Function Insertar_Devolucion_CXC() As Boolean
        Dim _Interface As TInterface_CXC
        Try
            _Interface = New TInterface_CXC
            ' Copy gives the interface its own DataSet with the same tables and rows, so changes
            ' it makes do not reach _Data.
            _Interface.Data = Me._Data.Copy
            _Interface.Numero_Devolucion = _Dev_Id
            _Interface.Paso_Devoluciones_A_CXC()


            Return True
        Catch ex As Exception
            _MsgError = "Devoluciones en CXC " & ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Chooses the inventory effect from the subdocument configured for returns.
    ''' Comportamiento_NotaCredito receives goods into Bodega_Danado, Comportamiento_Pedido takes
    ''' goods out of the register's invoice warehouse, and any other behaviour makes no movement.
    ''' </summary>
    Protected Function Insertar_Movimiento_Inventario() As Boolean
        Dim _Param As WELVAVEX.Catalogos.TSubDocumento
        Try
            Dim _RegEncab As DataRow = Nothing
            _RegEncab = _Data.Tables("Encabezado").Rows(0)
            Dim _Regdev As DataRow = Nothing
            _Regdev = _Data.Tables("Devolucion").Rows(0)
            _Param = New WELVAVEX.Catalogos.TSubDocumento(_Transaccion.Conexion)
            _Param.Col.Emp_Id = _RegEncab.Item("Emp_Id")
            _Param.Col.Doc_Id = TTipoDoc.Devolucion
            _Param.Col.SubDoc_Id = _RegEncab.Item("SubDoc_id")
            ' The branch parameters and the register are loaded only when the subdocument is
            ' found, because Crear_Tablas_Movimiento reads both.
            If _Param.ListKey Then
                _ParamSuc = New Welvavex.Parametros.TParametrosSucursal(_Transaccion.Conexion)
                _ParamSuc.Load(_RegEncab.Item("Emp_id"), _RegEncab.Item("Suc_id"))
                ' This local TCaja shadows the _Caja field, so the numbering register used by
                ' Insertar_Encabezado is left unchanged.
                Dim _Caja As New WELVAVEX.Catalogos.TCaja(_Transaccion.Conexion)
                _Caja.Col.Emp_Id = _RegEncab.Item("Emp_Id")
                _Caja.Col.Suc_Id = _RegEncab.Item("Suc_Id")
                _Caja.Col.Caja_Id = _RegEncab.Item("Caja_Id")
                If _Caja.ListKey Then
                    _RegCaja = _Caja.Col

                End If
                Select Case _Param.Col.Comportamiento
                    Case TRegSubDocumento.tipoComportamiento.Comportamiento_NotaCredito
                        'Entra al inventario para una Nota de Credito
                        'Verificamos de nuevo la bodega de la caja si es la misma que la de danado
                        If _RegCaja.Bodega_Factura <> _ParamSuc.Param.Bodega_Danado And _Regdev.Item("TipoDoc_Factura") <> TTipoDoc.Nota_Pedido Then
                            Dim _Mov As New WELVAVEX.Inventario.TMovimiento(Me._Transaccion.Conexion, True)
                            Dim _Movimiento As DataSet
                            ' False builds an incoming movement: positive quantities,
                            ' Mov_Inv_Default_Devolucion as the type, and Bodega_Danado as the
                            ' destination.
                            _Movimiento = Crear_Tablas_Movimiento(False)
                            _Mov.Data = _Movimiento
                            Return _Mov.Aplicar_Recibir(True)
                        Else
                            'Si es igual no se hace ningun movimiento
                            Return True
                        End If

                    Case TRegSubDocumento.tipoComportamiento.Comportamiento_Pedido
                        'Es un subdocumento de bodega y se afectara con una salida del inventario de la bodega del punto de venta

                        Dim _Mov As New WELVAVEX.Inventario.TMovimiento(Me._Transaccion.Conexion, False)
                        Dim _Movimiento As DataSet

                        ' True builds an outgoing movement with negated quantities and totals.
                        ' That movement is first inserted and then applied, and a failure at
                        ' either step is logged and returned.
                        _Movimiento = Crear_Tablas_Movimiento(True)
                        _Mov.Data = _Movimiento
                        If _Mov.Insert Then
                            If Not _Mov.Aplicar Then
                                Save_Msg(Me, _Mov.MSG_Error, "Insertar_Movimiento_Inventario")
                                _MsgError = _Mov.MSG_Error
                                Return False

                            Else
                                Return True
                            End If
                        Else
                            Save_Msg(Me, _Mov.MSG_Error, "Insertar_Movimiento_Inventario")
                            _MsgError = _Mov.MSG_Error
                            Return False
                        End If

                    ' Subdocuments with any other behaviour need no inventory change, so the
                    ' return still succeeds.
                    Case Else
                        Return True
                End Select


            End If

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Builds the movement DataSet for Insertar_Movimiento_Inventario from the Encabezado and
    ''' Detalle tables. pEsSalida flips the signs and picks the movement type, the adjustment kind
    ''' and the destination.
    ''' </summary>
    Private Function Crear_Tablas_Movimiento(ByVal pEsSalida As Boolean) As DataSet
        Dim _DS As New DataSet("Movimientos")
        Dim _Encabezado As DataTable
        Dim _Detalle As DataTable
        Dim DR_Detalle As DataRow = Nothing
        Dim DR_Encabezado As DataRow = Nothing
        Dim DR_Dev As DataRow = Nothing
        Dim _ArticuloBodega As New WELVAVEX.Catalogos.TArticuloXBodega(_Transaccion.Conexion)

        Dim DR_VentaEnc As DataRow
        DR_VentaEnc = _Data.Tables("Encabezado").Rows(0)

        _Encabezado = GenerarTablaEncabezado()
        _Detalle = GenerarTablaDetalle()
        'Registro de Encabezado ( Datos de la Factura )
        DR_Encabezado = _Encabezado.NewRow

        DR_Encabezado("Emp_Id") = DR_VentaEnc.Item("Emp_Id")
        DR_Encabezado("Suc_Id") = DR_VentaEnc.Item("Suc_Id")
        DR_Encabezado("Bodega_Id") = _RegCaja.Bodega_Factura
        DR_Encabezado("Mov_Id") = 0
        DR_Encabezado("Usuario_Id") = DR_VentaEnc.Item("Usuario_Id")
        ' Outgoing: totals are the negated header Costo and there is no destination. Example:
        ' Costo 120 gives -120. Incoming: totals are +120, with the same branch and Bodega_Danado
        ' as the destination.
        If pEsSalida Then
            DR_Encabezado("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Salida
            DR_Encabezado("Bodega_Destino") = 0
            DR_Encabezado("Mov_Tipo_Ajuste") = WELVAVEX.AccesoTablas.TTipoAjusteMov.Salida
            DR_Encabezado("Suc_Destino") = 0
            DR_Encabezado("Mov_Subtotal") = DR_VentaEnc.Item("Costo") * -1
            DR_Encabezado("Mov_Total") = DR_VentaEnc.Item("Costo") * -1
        Else
            DR_Encabezado("Tipo_Id") = _ParamSuc.Param.Mov_Inv_Default_Devolucion
            DR_Encabezado("Suc_Destino") = DR_VentaEnc.Item("Suc_Id")
            DR_Encabezado("Bodega_Destino") = _ParamSuc.Param.Bodega_Danado
            DR_Encabezado("Mov_Tipo_Ajuste") = WELVAVEX.AccesoTablas.TTipoAjusteMov.Cambio
            DR_Encabezado("Mov_Subtotal") = DR_VentaEnc.Item("Costo")
            DR_Encabezado("Mov_Total") = DR_VentaEnc.Item("Costo")
        End If


        ' The movement date is the return's date, while the applied and received dates are the
        ' current time.
        DR_Encabezado("Mov_Fecha") = DR_VentaEnc.Item("Fecha")
        DR_Encabezado("Mov_Fecha_Aplicado") = Now
        DR_Encabezado("Mov_Fecha_Anulado") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Despachado") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Impreso") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Ingreso") = CDate("1900-01-01")
        DR_Encabezado("Mov_Fecha_Recibido") = Now

        ' The price total is the header Subtotal, with its sign unchanged in both directions.
        DR_Encabezado("Mov_Precio_Total") = DR_VentaEnc.Item("Subtotal")

        DR_Encabezado("Mov_Comentario") = "Generado a partir de Devolución"
        DR_Encabezado("Mov_Estado") = "RE"
        DR_Encabezado("Mov_Utilizado") = 0
        DR_Encabezado("Mov_Interbodega") = 1
        DR_Encabezado("Mov_Aplicar_Consignacion") = 0
        DR_Encabezado("Mov_Usuario_Aplica") = DR_VentaEnc.Item("Usuario_Id")
        DR_Encabezado("Mov_Usuario_Anula") = 0
        DR_Encabezado("Mov_Usuario_Recibe") = DR_VentaEnc.Item("Usuario_Id")

        _Encabezado.Rows.Add(DR_Encabezado)
        Dim _Linea As Integer = 0
        For Each DR_Dev In _Data.Tables("Detalle").Rows
            _Linea = _Linea + 1
            DR_Detalle = _Detalle.NewRow
            DR_Detalle("Emp_Id") = DR_VentaEnc.Item("Emp_Id")
            DR_Detalle("Suc_Id") = DR_VentaEnc.Item("Suc_Id")
            ' Each detail row carries the branch's Bodega_Danado as its warehouse, whichever
            ' direction the header has.
            DR_Detalle("Bodega_Id") = _ParamSuc.Param.Bodega_Danado

            DR_Detalle("Mov_Id") = 0
            DR_Detalle("Detalle_Id") = _Linea
            DR_Detalle("Articulo_Id") = DR_Dev("Articulo_Id")
            DR_Detalle("Detalle_Fecha") = DR_VentaEnc.Item("Fecha")
            DR_Detalle("Detalle_Bulto") = 0
            ' Checks the header's Factura_Id, not the row's. With -1 the quantity comes from
            ' Cantidad_Dev, and otherwise from Cantidad.
            If DR_VentaEnc.Item("Factura_Id") = -1 Then
                If pEsSalida Then
                    'Es un subdocumento de bodega y se afectara con una salida del inventario de la bodega del punto de venta
                    _ArticuloBodega.Col.Emp_Id = DR_Dev.Item("Emp_id")
                    _ArticuloBodega.Col.Suc_Id = DR_Dev.Item("Suc_id")
                    _ArticuloBodega.Col.Bodega_Id = Me._RegCaja.Bodega_Factura
                    _ArticuloBodega.Col.Articulo_Id = DR_Dev.Item("Articulo_id")
                    If _ArticuloBodega.ListKey Then
                        DR_Detalle("Detalle_Cantidad") = DR_Dev("Cantidad_Dev") * -1
                        DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Cantidad_Dev") * -1
                        DR_Detalle("Detalle_SubTotal") = (DR_Dev("Cantidad_Dev") * DR_Dev("Costo_Unitario")) * -1
                    Else
                        DR_Detalle("Detalle_Cantidad") = DR_Dev("Cantidad_Dev") * -1
                        DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Cantidad_Dev") * -1
                        DR_Detalle("Detalle_SubTotal") = (DR_Dev("Cantidad_Dev") * DR_Dev("Costo_Unitario")) * -1
                    End If
                Else
                    DR_Detalle("Detalle_Cantidad") = DR_Dev("Cantidad_Dev")
                    DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Cantidad_Dev")
                    DR_Detalle("Detalle_SubTotal") = (DR_Dev("Cantidad_Dev") * DR_Dev("Costo_Unitario"))
                End If
            Else
                ' Example: Cantidad 4 and Costo_Unitario 5 give quantity -4 and subtotal -20 when
                ' outgoing, and 4 and 20 when incoming.
                If pEsSalida Then
                    DR_Detalle("Detalle_Cantidad") = DR_Dev("Cantidad") * -1
                    DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Cantidad") * -1
                    DR_Detalle("Detalle_SubTotal") = (DR_Dev("Cantidad") * DR_Dev("Costo_Unitario")) * -1
                Else
                    DR_Detalle("Detalle_Cantidad") = DR_Dev("Cantidad")
                    DR_Detalle("Detalle_Cantidad_Firme") = DR_Dev("Cantidad")
                    DR_Detalle("Detalle_SubTotal") = (DR_Dev("Cantidad") * DR_Dev("Costo_Unitario"))
                End If

            End If
            DR_Detalle("Detalle_Cantidad_Consignacion") = 0
            ' Both cost fields take the row's Costo_Unitario, with no lookup of the current
            ' article cost.
            DR_Detalle("Detalle_Costo_Bruto_Unitario") = DR_Dev("Costo_Unitario")
            DR_Detalle("Detalle_Costo_Unitario") = DR_Dev("Costo_Unitario")
            DR_Detalle("Detalle_Precio_Unitario") = DR_Dev("Precio_Unitario")

            DR_Detalle("Detalle_Costo_Unitario_Ant") = 0
            DR_Detalle("Detalle_Costo_Bruto_Anterior") = 0
            DR_Detalle("Detalle_Estado") = "RE"

            _Detalle.Rows.Add(DR_Detalle)
        Next
        _DS.Tables.Add(_Encabezado)
        _DS.Tables.Add(_Detalle)

        Return _DS
    End Function

    ''' <summary>
    ''' Shared header schema for both movement builders. Declared As Object, so Columns.Add is late
    ''' bound, and the result is returned as a DataTable. Neither builder fills SubDoc_id, so it
    ''' stays DBNull.
    ''' </summary>
    Private Function GenerarTablaEncabezado() As DataTable
        Dim _Tabla As Object = New DataTable("Encabezado")

        _Tabla.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Tipo_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("SubDoc_id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Usuario_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Suc_Destino", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Bodega_Destino", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Tipo_Ajuste", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Aplicado", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Anulado", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Despachado", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Impreso", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Ingreso", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Fecha_Recibido", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Mov_Subtotal", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Mov_Total", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Mov_Precio_Total", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Mov_Comentario", System.Type.GetType("System.String")))
        _Tabla.Columns.Add(New DataColumn("Mov_Estado", System.Type.GetType("System.String")))
        _Tabla.Columns.Add(New DataColumn("Mov_Utilizado", System.Type.GetType("System.Boolean")))
        _Tabla.Columns.Add(New DataColumn("Mov_Interbodega", System.Type.GetType("System.Boolean")))
        _Tabla.Columns.Add(New DataColumn("Mov_Aplicar_Consignacion", System.Type.GetType("System.Boolean")))
        _Tabla.Columns.Add(New DataColumn("Mov_Usuario_Aplica", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Usuario_Anula", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Usuario_Recibe", System.Type.GetType("System.Int32")))

        Return _Tabla
    End Function

    ''' <summary>
    ''' Shared detail schema for both movement builders. Articulo_Nombre and Detalle_Cantidad_Rec
    ''' are never filled, so they stay DBNull.
    ''' </summary>
    Private Function GenerarTablaDetalle() As DataTable
        Dim _Tabla As Object = New DataTable("Detalle")

        _Tabla.Columns.Add(New DataColumn("Emp_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Suc_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Bodega_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Mov_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Id", System.Type.GetType("System.Int32")))
        _Tabla.Columns.Add(New DataColumn("Articulo_Id", System.Type.GetType("System.String")))
        _Tabla.Columns.Add(New DataColumn("Articulo_Nombre", System.Type.GetType("System.String")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Fecha", System.Type.GetType("System.DateTime")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Bulto", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Cantidad", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Cantidad_Rec", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Cantidad_Consignacion", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Cantidad_Firme", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Unitario", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Costo_Unitario", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Precio_Unitario", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_SubTotal", System.Type.GetType("System.String")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Costo_Unitario_Ant", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Costo_Bruto_Anterior", System.Type.GetType("System.Double")))
        _Tabla.Columns.Add(New DataColumn("Detalle_Estado", System.Type.GetType("System.String")))

        Return _Tabla
    End Function

    ''' <summary>
    ''' Queues the return in Fas_Cola_Documento as a DEV document, marked as not yet sent.
    ''' Doc_Id is the return's number, _Dev_Id.
    ''' </summary>
    Private Function Insertar_Cola_Documento(ByVal pClasificacion As String, ByVal pBodega_Id As Integer, ByVal pSubDoc_Id As Integer) As Boolean
        Dim _Sql As New TInsert(Me._Transaccion.Conexion)
        Try
            _Sql.Table = "Fas_Cola_Documento"
            ' Company, branch, register and date come from _Cols, which Insert fills from the
            ' Encabezado row before calling. The warehouse and subdocument come from the caller.
            _Sql.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            _Sql.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            _Sql.Into("Bodega_Id", New TValue(pBodega_Id))
            _Sql.Into("Caja_Id", New TValue(_Cols.Caja_Id))
            _Sql.Into("Doc_Clasificacion", New TValue(pClasificacion))
            _Sql.Into("Doc_Tipo", New TValue(TipoFactura))
            _Sql.Into("Doc_Id", New TValue(_Dev_Id))
            _Sql.Into("Subdoc_Id", New TValue(pSubDoc_Id))
            _Sql.Into("Doc_Enviado", New TValue(False))
            _Sql.Into("Doc_Fecha", New TValue(_Cols.Fecha))
            If _Sql.Execute Then
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Insert")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up a layaway header by the key in _Cols. On a hit, it clears _Data, puts the result in
    ''' as its first table and loads _RegFactura from it, so any input tables already in _Data are
    ''' lost.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String) As Boolean
        Dim _Sql As New TQuery(_Transaccion.Conexion)
        Try
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "TipoDoc_id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Caja_Id"))
            _Sql.Selected(New TField("A", "Factura_Id", "Factura_Id"))
            _Sql.Selected(New TField("A", "Tipo_Id"))
            _Sql.Selected(New TField("A", "SubDoc_id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("A", "Cliente_Id"))
            _Sql.Selected(New TField("A", "Operacion_id"))
            _Sql.Selected(New TField("A", "Cierre_id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Vendedor_Id"))
            _Sql.Selected(New TField("A", "Factura_Fecha"))
            _Sql.Selected(New TField("A", "Factura_Articulos"))
            _Sql.Selected(New TField("A", "Factura_Cliente"))
            _Sql.Selected(New TField("A", "Factura_Puntos"))
            _Sql.Selected(New TField("A", "Factura_Costo"))
            _Sql.Selected(New TField("A", "Factura_Exento"))
            _Sql.Selected(New TField("A", "Factura_Exento_Bruto"))
            _Sql.Selected(New TField("A", "Factura_Gravado"))
            _Sql.Selected(New TField("A", "Factura_Gravado_Bruto"))
            _Sql.Selected(New TField("A", "Factura_Subtotal"))
            _Sql.Selected(New TField("A", "Factura_Descuento"))
            _Sql.Selected(New TField("A", "Factura_Impuesto"))
            _Sql.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            _Sql.Selected(New TField("A", "Factura_Redondeo"))
            _Sql.Selected(New TField("A", "Factura_Total"))
            _Sql.Selected(New TField("A", "Factura_Saldo"))
            _Sql.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            _Sql.Selected(New TField("A", "Factura_AcumMonedero"))
            _Sql.Selected(New TField("A", "MonederoTarj_id"))
            _Sql.Selected(New TField("A", "Factura_OnLine"))
            _Sql.Selected(New TField("A", "Factura_FP_Efectivo"))
            _Sql.Selected(New TField("A", "Factura_FP_Tarjeta"))
            _Sql.Selected(New TField("A", "Factura_FP_Cheque"))
            _Sql.Selected(New TField("A", "Factura_FP_Monedero"))
            _Sql.Selected(New TField("A", "Factura_FP_NotaCredito"))
            _Sql.Selected(New TField("A", "Factura_FP_Cupon"))
            _Sql.Selected(New TField("A", "CF_Tarjeta_Id"))
            _Sql.Selected(New TField("A", "Factura_Redondeo"))

            _Sql.From(New TFrom(pTabla, "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If _Sql.Open Then

                ' No rows sets _Eof and "No hay datos", and _Data is left as it was.
                If _Sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_Sql.Data)
                    ' Record_Load_Factura reads _Data's first table, the one just added.
                    Record_Load_Factura()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Consulta_Encabezado")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks up the source layaway header by the Devolucion row's company, source branch, register
    ''' and number, under the given type. It loads _RegFactura straight from the query and leaves
    ''' _Data untouched, so Insert can keep using its input tables.
    ''' </summary>
    Private Function Consulta_Encabezado(ByVal pTabla As String, ByVal pTipoDocumento As Integer) As Boolean
        Dim _Sql As New TQuery(_Transaccion.Conexion)
        Try
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "TipoDoc_id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Caja_Id"))
            _Sql.Selected(New TField("A", "Factura_Id"))
            _Sql.Selected(New TField("A", "Tipo_Id"))
            _Sql.Selected(New TField("A", "SubDoc_id"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("A", "Cliente_Id"))
            _Sql.Selected(New TField("A", "Operacion_id"))
            _Sql.Selected(New TField("A", "Cierre_id"))
            _Sql.Selected(New TField("A", "Usuario_Id"))
            _Sql.Selected(New TField("A", "Vendedor_Id"))
            _Sql.Selected(New TField("A", "Factura_Fecha"))
            _Sql.Selected(New TField("A", "Factura_Articulos"))
            _Sql.Selected(New TField("A", "Factura_Cliente"))
            _Sql.Selected(New TField("A", "Factura_Puntos"))
            _Sql.Selected(New TField("A", "Factura_Costo"))
            _Sql.Selected(New TField("A", "Factura_Exento"))
            _Sql.Selected(New TField("A", "Factura_Exento_Bruto"))
            _Sql.Selected(New TField("A", "Factura_Gravado"))
            _Sql.Selected(New TField("A", "Factura_Gravado_Bruto"))
            _Sql.Selected(New TField("A", "Factura_Subtotal"))
            _Sql.Selected(New TField("A", "Factura_Descuento"))
            _Sql.Selected(New TField("A", "Factura_Impuesto"))
            _Sql.Selected(New TField("A", "Factura_Gasto"))
            _Sql.Selected(New TField("A", "Factura_Total_Sin_Redondeo"))
            _Sql.Selected(New TField("A", "Factura_Redondeo"))
            _Sql.Selected(New TField("A", "Factura_Total"))
            _Sql.Selected(New TField("A", "Factura_Saldo"))
            _Sql.Selected(New TField("A", "Factura_Porc_Desc_Global"))
            _Sql.Selected(New TField("A", "Factura_AcumMonedero"))
            _Sql.Selected(New TField("A", "MonederoTarj_id"))
            _Sql.Selected(New TField("A", "Factura_OnLine"))
            _Sql.Selected(New TField("A", "Factura_FP_Efectivo"))
            _Sql.Selected(New TField("A", "Factura_FP_Tarjeta"))
            _Sql.Selected(New TField("A", "Factura_FP_Cheque"))
            _Sql.Selected(New TField("A", "Factura_FP_Monedero"))
            _Sql.Selected(New TField("A", "Factura_FP_NotaCredito"))
            _Sql.Selected(New TField("A", "Factura_FP_Cupon"))
            _Sql.Selected(New TField("A", "CF_Tarjeta_Id"))

            _Sql.From(New TFrom(pTabla, "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Emp_Id")))
            _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pTipoDocumento))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Suc_Factura")))
            _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Caja_Factura")))
            _Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Data.Tables("Devolucion").Rows(0).Item("Factura_Id")))
            If _Sql.Open Then

                If _Sql.RowCount > 0 Then
                    Record_Load_Factura_Apartado(_Sql.Data)
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the given table into a freshly initialised _RegFactura.
    ''' Factura_Devolucion is reset to an empty string.
    ''' </summary>
    Private Sub Record_Load_Factura_Apartado(ByVal pDatatable As DataTable)
        _RegFactura.Initialize()
        With pDatatable.Rows(0)
            _RegFactura.Emp_Id = .Item("Emp_Id")
            _RegFactura.Suc_Id = .Item("Suc_Id")
            _RegFactura.Caja_Id = .Item("Caja_Id")
            _RegFactura.Factura_Id = .Item("Factura_Id")
            _RegFactura.Factura_Devolucion = ""
            _RegFactura.Tipo_Id = .Item("Tipo_Id")
            _RegFactura.SubDoc_id = .Item("SubDoc_id")
            _RegFactura.Bodega_Id = .Item("Bodega_Id")
            _RegFactura.Cliente_Id = .Item("Cliente_Id")
            _RegFactura.Operacion_id = .Item("Operacion_id")
            _RegFactura.Cierre_id = .Item("Cierre_id")
            _RegFactura.Usuario_Id = .Item("Usuario_Id")
            _RegFactura.Vendedor_Id = .Item("Vendedor_Id")
            _RegFactura.Fecha = .Item("Factura_Fecha")
            _RegFactura.Articulos = .Item("Factura_Articulos")
            _RegFactura.Cliente = .Item("Factura_Cliente")
            _RegFactura.Puntos = .Item("Factura_Puntos")
            _RegFactura.Costo = .Item("Factura_Costo")
            _RegFactura.Exento = .Item("Factura_Exento")
            _RegFactura.Exento_Bruto = .Item("Factura_Exento_Bruto")
            _RegFactura.Gravado = .Item("Factura_Gravado")
            _RegFactura.Gravado_Bruto = .Item("Factura_Gravado_Bruto")
            _RegFactura.Subtotal = .Item("Factura_Subtotal")
            _RegFactura.Descuento = .Item("Factura_Descuento")
            _RegFactura.Impuesto = .Item("Factura_Impuesto")
            _RegFactura.Total_Sin_Redondeo = .Item("Factura_Total_Sin_Redondeo")
            _RegFactura.Redondeo = .Item("Factura_Redondeo")
            _RegFactura.Total = .Item("Factura_Total")
            _RegFactura.Saldo = .Item("Factura_Saldo")
            _RegFactura.Porc_Desc_Global = .Item("Factura_Porc_Desc_Global")
            _RegFactura.AcumMonedero = .Item("Factura_AcumMonedero")
            _RegFactura.MonederoTarj_id = .Item("MonederoTarj_id")
            _RegFactura.OnLine = .Item("Factura_OnLine")
            _RegFactura.FP_Efectivo = .Item("Factura_FP_Efectivo")
            _RegFactura.FP_Tarjeta = .Item("Factura_FP_Tarjeta")
            _RegFactura.FP_Cheque = .Item("Factura_FP_Cheque")
            _RegFactura.FP_Monedero = .Item("Factura_FP_Monedero")
            _RegFactura.FP_NotaCredito = .Item("Factura_FP_NotaCredito")
            _RegFactura.FP_Cupon = .Item("Factura_FP_Cupon")
            _RegFactura.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
            _RegFactura.Redondeo = .Item("Factura_Redondeo")
        End With
    End Sub

    ''' <summary>
    ''' Loads the layaway detail by the key in _Cols without the Articulo_Info join. It returns True
    ''' even when no line is found, and it keeps the table name the query returned.
    ''' </summary>
    Private Function Consulta_Detalle(ByVal pTabla As String) As Boolean
        Dim _Sql As New TQuery(Me._Transaccion.Conexion)

        Try
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.Selected(New TField("A", "TipoDoc_id"))
            _Sql.Selected(New TField("A", "Suc_Id"))
            _Sql.Selected(New TField("A", "Caja_Id"))
            _Sql.Selected(New TField("A", "Factura_Id"))
            _Sql.Selected(New TField("A", "Detalle_Id"))
            _Sql.Selected(New TField("A", "Articulo_Id"))
            _Sql.Selected(New TField("A", "Detalle_Articulo_Nombre", "Articulo_Nombre"))
            _Sql.Selected(New TField("A", "Bodega_Id"))
            _Sql.Selected(New TField("A", "Detalle_Fecha"))
            _Sql.Selected(New TField("A", "Detalle_Cantidad"))
            _Sql.Selected(New TField("A", "Detalle_Saldo"))
            _Sql.Selected(New TField("A", "Detalle_Costo_Unitario"))
            _Sql.Selected(New TField("A", "Detalle_Precio_Unitario"))
            _Sql.Selected(New TField("A", "Detalle_Descuento_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Descuento_Porc"))
            _Sql.Selected(New TField("A", "Detalle_Gasto_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Impuesto_Monto"))
            _Sql.Selected(New TField("A", "Detalle_Impuesto_Porc"))
            _Sql.Selected(New TField("A", "Detalle_Puntaje"))
            _Sql.Selected(New TField("A", "Detalle_Total"))
            _Sql.Selected(New TField("A", "Detalle_AcumMonedero"))
            _Sql.Selected(New TField("A", "Detalle_PorcMonedero"))
            _Sql.Selected(New TField("A", "Detalle_Regalo"))
            _Sql.From(New TFrom(pTabla, "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            ' Replaces any earlier detail DataSet in _RegFactura.
            If _Sql.Open Then
                _RegFactura.Detalle = New DataSet
                _RegFactura.Detalle.Tables.Add(_Sql.Data)
                Return True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Consultar_Detalle")
                _MsgError = _Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads _Data's first table, which the one-argument Consulta_Encabezado has just replaced with
    ''' the header row.
    ''' </summary>
    Private Sub Record_Load_Factura()
        _RegFactura.Initialize()
        With _Data.Tables(0).Rows(0)
            _RegFactura.Emp_Id = .Item("Emp_Id")
            _RegFactura.Suc_Id = .Item("Suc_Id")
            _RegFactura.Caja_Id = .Item("Caja_Id")
            _RegFactura.Factura_Id = .Item("Factura_Id")
            _RegFactura.Factura_Devolucion = ""
            _RegFactura.Tipo_Id = .Item("Tipo_Id")
            _RegFactura.SubDoc_id = .Item("SubDoc_id")
            _RegFactura.Bodega_Id = .Item("Bodega_Id")
            _RegFactura.Cliente_Id = .Item("Cliente_Id")
            _RegFactura.Operacion_id = .Item("Operacion_id")
            _RegFactura.Cierre_id = .Item("Cierre_id")
            _RegFactura.Usuario_Id = .Item("Usuario_Id")
            _RegFactura.Vendedor_Id = .Item("Vendedor_Id")
            _RegFactura.Fecha = .Item("Factura_Fecha")
            _RegFactura.Articulos = .Item("Factura_Articulos")
            _RegFactura.Cliente = .Item("Factura_Cliente")
            _RegFactura.Puntos = .Item("Factura_Puntos")
            _RegFactura.Costo = .Item("Factura_Costo")
            _RegFactura.Exento = .Item("Factura_Exento")
            _RegFactura.Exento_Bruto = .Item("Factura_Exento_Bruto")
            _RegFactura.Gravado = .Item("Factura_Gravado")
            _RegFactura.Gravado_Bruto = .Item("Factura_Gravado_Bruto")
            _RegFactura.Subtotal = .Item("Factura_Subtotal")
            _RegFactura.Descuento = .Item("Factura_Descuento")
            _RegFactura.Impuesto = .Item("Factura_Impuesto")
            _RegFactura.Total_Sin_Redondeo = .Item("Factura_Total_Sin_Redondeo")
            _RegFactura.Redondeo = .Item("Factura_Redondeo")
            _RegFactura.Total = .Item("Factura_Total")
            _RegFactura.Saldo = .Item("Factura_Saldo")
            _RegFactura.Porc_Desc_Global = .Item("Factura_Porc_Desc_Global")
            _RegFactura.AcumMonedero = .Item("Factura_AcumMonedero")
            _RegFactura.MonederoTarj_id = .Item("MonederoTarj_id")
            _RegFactura.OnLine = .Item("Factura_OnLine")
            _RegFactura.FP_Efectivo = .Item("Factura_FP_Efectivo")
            _RegFactura.FP_Tarjeta = .Item("Factura_FP_Tarjeta")
            _RegFactura.FP_Cheque = .Item("Factura_FP_Cheque")
            _RegFactura.FP_Monedero = .Item("Factura_FP_Monedero")
            _RegFactura.FP_NotaCredito = .Item("Factura_FP_NotaCredito")
            _RegFactura.FP_Cupon = .Item("Factura_FP_Cupon")
            _RegFactura.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
            _RegFactura.Redondeo = .Item("Factura_Redondeo")
        End With
    End Sub

#End Region

#Region "Overrides"

    ''' <summary>
    ''' Modifica registro de factura_devolucion
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Dim _Sql As New TUpdate(Me._Transaccion.Conexion)

        Try
            _Sql.Table = "Factura_Devolucion"
            _Sql.SetValue("Suc_Factura", New TValue(_Cols.Suc_Factura))
            _Sql.SetValue("Caja_Factura", New TValue(_Cols.Caja_Factura))
            _Sql.SetValue("Factura_Id", New TValue(_Cols.Factura_Id))
            _Sql.SetValue("Cliente_Id", New TValue(_Cols.Cliente_Id))
            _Sql.SetValue("Devolucion_Fecha", New TValue(_Cols.Fecha))
            _Sql.SetValue("Devolucion_Total", New TValue(_Cols.Total))
            _Sql.SetValue("Devolucion_Saldo", New TValue(_Cols.Saldo))
            _Sql.SetValue("Devolucion_Gastado", New TValue(_Cols.Gastado))
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' The type is fixed to Devolucion, so rows stored under another type, such as the
            ' NotaCredito returns that Insertar_Encabezado files, are not matched.
            _Sql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
            _Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Sql.Where(New TField("Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))
            If _Sql.Execute Then
                Modify = True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Modify")
                _MsgError = _Sql.MSG_Error
                Modify = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Modify = False
        End Try

    End Function


    ''' <summary>
    ''' Borra registro de factura_devolucion de tipo "devolucion" (DEV)
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Dim _Sql As New TDelete(Me._Transaccion.Conexion)
        Try
            _Sql.Table = "Factura_Devolucion"
            _Sql.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            ' As in Modify, only rows stored under the Devolucion type and the full key in _Cols
            ' are deleted.
            _Sql.Where(New TField("TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
            _Sql.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _Sql.Where(New TField("Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _Sql.Where(New TField("Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))
            If _Sql.Execute Then
                Remove = True
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Delete")
                _MsgError = _Sql.MSG_Error
                Remove = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Remove = False
        End Try
    End Function


    ''' <summary>
    ''' Consulta registro de factura_devolucion de tipo "devolucion" (DEV)
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        ' On a hit, replaces _Data with the result and loads _Cols from it through Record_Load. On
        ' a miss, resets _Cols, so the key fields are cleared too and must be set again before
        ' another lookup.
        Dim _sql As New TQuery(Me._Transaccion.Conexion)
        Try
            _sql.Selected(New TField("A", "Emp_Id"))
            _sql.Selected(New TField("A", "TipoDoc_id"))
            _sql.Selected(New TField("A", "Suc_Id"))
            _sql.Selected(New TField("A", "Caja_Id"))
            _sql.Selected(New TField("A", "Devolucion_Id"))
            _sql.Selected(New TField("A", "Suc_Factura"))
            _sql.Selected(New TField("A", "Caja_Factura"))
            _sql.Selected(New TField("A", "Factura_Id"))

            _sql.Selected(New TField("A", "Cliente_Id"))
            _sql.Selected(New TField("A", "Devolucion_Fecha"))
            _sql.Selected(New TField("A", "Devolucion_Total"))
            _sql.Selected(New TField("A", "Devolucion_Saldo"))
            _sql.Selected(New TField("A", "Devolucion_Gastado"))

            _sql.From(New TFrom("Factura_Devolucion", "A", True))
            _sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
            _sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _sql.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))
            If _sql.Open Then
                If _sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_sql.Data)
                    Record_Load()
                    ListKey = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ListKey = False
                End If
            Else
                Save_Msg(Me, _sql.MSG_Error, "ListKey")
                _MsgError = _sql.MSG_Error
                ListKey = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ListKey = False
        End Try
    End Function


    ''' <summary>
    ''' Consulta registros de factura_devolucion de tipo "devolucion" (DEV)
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        ' The Param argument is not read. The filter is the same full key as in ListKey. On
        ' success, the rows stay in _Data while _Cols is reset, so callers read the rows rather
        ' than _Cols.
        Dim _sql As New TQuery(Me._Transaccion.Conexion)
        Try
            _sql.Selected(New TField("A", "Emp_Id"))
            _sql.Selected(New TField("A", "TipoDoc_id"))
            _sql.Selected(New TField("A", "Suc_Id"))
            _sql.Selected(New TField("A", "Caja_Id"))
            _sql.Selected(New TField("A", "Devolucion_Id"))
            _sql.Selected(New TField("A", "Suc_Factura"))
            _sql.Selected(New TField("A", "Caja_Factura"))
            _sql.Selected(New TField("A", "Factura_Id"))

            _sql.Selected(New TField("A", "Cliente_Id"))
            _sql.Selected(New TField("A", "Devolucion_Fecha"))
            _sql.Selected(New TField("A", "Devolucion_Total"))
            _sql.Selected(New TField("A", "Devolucion_Saldo"))
            _sql.Selected(New TField("A", "Devolucion_Gastado"))
            _sql.From(New TFrom("Factura_Devolucion", "A", True))
            _sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            _sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
            _sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            _sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            _sql.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Devolucion_Id))


            If _sql.Open Then
                ' An empty result still returns True, with _Eof set to True.
                _Eof = (_sql.RowCount <= 0)
                Clear()
                _Data.Tables.Add(_sql.Data)
                _MsgError = ""
                _Cols.Initialize()
                List = True
            Else
                Save_Msg(Me, _sql.MSG_Error, "List")
                _MsgError = _sql.MSG_Error
                List = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            List = False
        End Try
    End Function


    ''' <summary>
    ''' Consulta las devoluciones con saldo para nota de credito
    ''' </summary>
    Public Function List_Devolucion_Nota(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pCaja_id As Integer, ByVal pFactura_id As Long) As Boolean
        Dim _sql As New TQuery(Me._Transaccion.Conexion)
        Try
            _sql.Selected(New TField("A", "Emp_Id"))
            _sql.Selected(New TField("A", "TipoDoc_id"))
            _sql.Selected(New TField("A", "Suc_Id"))
            _sql.Selected(New TField("A", "Caja_Id"))
            _sql.Selected(New TField("A", "Devolucion_Id"))
            _sql.Selected(New TField("A", "Suc_Factura"))
            _sql.Selected(New TField("A", "Caja_Factura"))
            _sql.Selected(New TField("A", "Factura_Id"))
            _sql.Selected(New TField("A", "Cliente_Id"))
            _sql.Selected(New TField("A", "Devolucion_Fecha"))
            _sql.Selected(New TField("A", "Devolucion_Total"))
            _sql.Selected(New TField("A", "Devolucion_Saldo"))
            _sql.Selected(New TField("A", "Devolucion_Gastado"))

            _sql.From(New TFrom("Factura_Devolucion", "A", True))
            _sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            _sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(TTipoDoc.Devolucion))
            _sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            _sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(pCaja_id))
            _sql.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(pFactura_id))
            ' Only returns with a positive balance are found. A balance of 0 returns False with
            ' "No hay datos" and clears _Cols.
            _sql.Where(New TField("A", "Devolucion_Saldo"), OperadoresFiltros.Mayor, New TValue(0))


            If _sql.Open Then
                If _sql.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(_sql.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, _sql.MSG_Error, "List_Devolucion_Nota")
                _MsgError = _sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reloads a stored return for printing, using the key in _Cols. It reads the layaway header
    ''' (replacing _Data) and the detail, then adds client, seller and user names. It then builds
    ''' the source-document label from Factura_Devolucion.
    ''' </summary>
    Public Function ReImprimir() As Boolean
        Dim _Cliente As Catalogos.TCliente
        Dim _Vendedor As Catalogos.TVendedor
        Dim _Usuario As Seguridad.TSegUsuario

        Dim _Existe As Boolean = False
        Try
            ' _Existe is set to True only after the header is found. The detail lookup's result is
            ' not part of it.
            If Consulta_Encabezado("Apartado_Encabezado") Then
                Consulta_Detalle("Apartado_Detalle")
                _Existe = True
            End If

            If _Existe Then

                _Cliente = New Catalogos.TCliente(Me._Transaccion.Conexion)
                _Vendedor = New WELVAVEX.Catalogos.TVendedor(Me._Transaccion.Conexion)
                _Usuario = New WELVAVEX.Seguridad.TSegUsuario(Me._Transaccion.Conexion)
                _Cliente.Col.Emp_Id = _RegFactura.Emp_Id
                _Cliente.Col.Cliente_Id = _RegFactura.Cliente_Id
                If _Cliente.ListKey() Then
                    _RegFactura.Cliente = _Cliente.Col.Nombre
                    _RegFactura.Cliente_Plazo = _Cliente.Col.Plazo
                    _RegFactura.Cliente_Precio = _Cliente.Col.Precio
                    ' The due date is the document date plus the client's term in days. Example: a
                    ' term of 30 gives a date 30 days after Fecha.
                    _RegFactura.Fecha_Vence = _RegFactura.Fecha.AddDays(_Cliente.Col.Plazo)
                End If
                _Vendedor.Col.Emp_Id = _RegFactura.Emp_Id
                _Vendedor.Col.Vendedor_Id = _RegFactura.Vendedor_Id
                If _Vendedor.ListKey Then
                    _RegFactura.Vendedor = _Vendedor.Col.Nombre
                End If
                _Usuario.Col.Usuario_Id = _RegFactura.Usuario_Id
                If _Usuario.ListKey Then
                    _RegFactura.Usuario = _Usuario.Col.Nombre
                End If

                Dim _Sql As New TQuery(Me._Transaccion.Conexion)
                _Sql.Selected(New TField("A", "TipoDoc_id"))
                _Sql.Selected(New TField("A", "Suc_Factura"))
                _Sql.Selected(New TField("A", "Caja_Factura"))
                _Sql.Selected(New TField("A", "Factura_id"))
                _Sql.From(New TFrom("Factura_Devolucion", "A", True))
                _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._RegFactura.Emp_Id))
                _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
                _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._RegFactura.Suc_Id))
                _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._RegFactura.Caja_Id))
                ' Matching Devolucion_Id with the header's Factura_Id works because
                ' Insertar_Encabezado writes the same _Dev_Id into both tables.
                _Sql.Where(New TField("A", "Devolucion_Id"), OperadoresFiltros.Igual, New TValue(Me._RegFactura.Factura_Id))

                If _Sql.Open Then
                    If _Sql.RowCount > 0 Then
                        ' Zero-padded label: branch 5, register 2 and number 123 give
                        ' "005-02-0000123".
                        _RegFactura.Factura_Devolucion = Format(_Sql.Data.Rows(0).Item("Suc_Factura"), "000") & "-" &
                                                        Format(_Sql.Data.Rows(0).Item("Caja_Factura"), "00") & "-" &
                                                        Format(_Sql.Data.Rows(0).Item("Factura_id"), "0000000")
                        _Existe = True
                    Else
                        _Existe = False
                    End If
                Else
                    Save_Msg(Me, _Sql.MSG_Error, "Reimprimir")
                    _MsgError = _Sql.MSG_Error
                    _Existe = False
                End If
            End If


        Catch ex As Exception
            ' After an exception, the method returns _Existe as it stood when the exception was
            ' thrown.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
        End Try
        Return _Existe
    End Function
    ''' <summary>
    ''' Consulta si existe el encabezado de apartado de la devolucion
    ''' </summary>
    Public Function Exists() As Boolean
        ' Uses the same key from _Cols as the one-argument header lookup, but reads only Emp_Id
        ' and leaves _Data and _RegFactura untouched.
        Dim _Sql As New TQuery(Me._Transaccion.Conexion)
        Try
            _Sql.Selected(New TField("A", "Emp_Id"))
            _Sql.From(New TFrom("Apartado_Encabezado", "A", True))
            _Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            _Sql.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Me._Cols.TipoDoc_id))
            _Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            _Sql.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Caja_Id))
            _Sql.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Factura_Id))
            If _Sql.Open Then
                ' True when at least one header row matches. A failed query returns False, logs
                ' the error and records it in _MsgError.
                Exists = _Sql.RowCount > 0
            Else
                Save_Msg(Me, _Sql.MSG_Error, "Exists")
                _MsgError = _Sql.MSG_Error
                Exists = False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Exists = False
        End Try
    End Function

#End Region

End Class
