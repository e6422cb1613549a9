' Turns an incoming e-commerce express order, held in a TRegExpOrden record, into a stored order
' inside one database transaction. Insert picks one of two paths. For a multi-branch sale it calls
' Generar_Distribucion_Pedido. Otherwise it validates, lets Cargar_Orden build in-memory
' DataTables (header, lines, taxes, payment, shipping service, delivery location), and then calls
' the Insertar_* steps in a fixed order. Both paths end with Actualizar_Control_Monitoreo before
' the commit, and any step that returns False raises with _MsgError and rolls back. The steps
' share state through private fields: _Cols as input, _Orden_Id as the new consecutive, and the
' DataTables that Cargar_Orden fills for the later steps.
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Catalogos

Partial Public Class TExpOrden
    Inherits TManagerTable
    ''' <summary>
    ''' Input record holding every order value that Cargar_Orden copies into the tables; it is
    ''' created empty in the constructor and replaced or filled through Col before Insert.
    ''' </summary>
    Private _Cols As TRegExpOrden
    ''' <summary>
    ''' Order consecutive taken from Contador_Orden_Sig at the start of Cargar_Orden; it is reset to
    ''' 0 first, so it stays 0 if that call fails.
    ''' </summary>
    Private _Orden_Id As Integer
    Private _OrdenEcommerce_Id As Long
    ''' <summary>
    ''' Chooses the branch in Insert; it defaults to False, which is the single-order path that
    ''' validates first and loads the tables.
    ''' </summary>
    Private _EsVentaMultiple_Suc As Boolean = False
    ''' <summary>
    ''' These tables are rebuilt by Crear_Estructuras_Tablas on each Cargar_Orden call, so rows from
    ''' an earlier call never carry over.
    ''' </summary>
    Private _Encabezado As DataTable
    Private _Detalle As DataTable
    Private _Impuesto As DataTable
    Private _Pago As DataTable
    Private _Servicio As DataTable
    Private _Servicio_Impuesto As DataTable
    Private _ExpUbicacion As DataTable
    Private _Bodega_Id As Integer
    ''' <summary>
    ''' Set in Cargar_Orden from the company parameter; it is True only when that parameter's value
    ''' equals "SI".
    ''' </summary>
    Private _AplicaComprometidoExpress As Boolean

    ''' <summary>
    ''' Hands the connection to the base manager and creates an empty input record, so Col is never
    ''' Nothing right after construction.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExpOrden()
    End Sub
    Public Property Col() As TRegExpOrden
        Get
            Return Me._Cols
        End Get
        Set(ByVal Value As TRegExpOrden)
            Me._Cols = Value
        End Set
    End Property
    ''' <summary>
    ''' Read-only because only Cargar_Orden assigns it; the value is meaningful after Insert has run
    ''' the single-order path.
    ''' </summary>
    Public ReadOnly Property Orden_Id() As Integer
        Get
            Return Me._Orden_Id
        End Get
    End Property

    Public Property EsVentaMultiple_Suc() As Boolean
        Get
            Return Me._EsVentaMultiple_Suc
        End Get
        Set(ByVal Value As Boolean)
            Me._EsVentaMultiple_Suc = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns True only when every step succeeded and the transaction committed; any failure is
    ''' logged, stored in _MsgError and reported as False.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim resultado As Boolean = False
        ' Records whether BeginTransaction has run, so the Catch block calls RollBack only when a
        ' transaction is actually open.
        Dim lInicioTrans As Boolean = False
        Try
            'INICIAR TRANSACCION
            If EsVentaMultiple_Suc Then
                ' The multi-branch path opens the transaction before any work, so every failure
                ' from here on rolls back.
                lInicioTrans = True
                _Transaccion.BeginTransaction()
                If Not Generar_Distribucion_Pedido() Then Throw New Exception(_MsgError)
            Else
                ' Validation runs before the transaction opens, so a validation failure leaves
                ' lInicioTrans False and nothing is rolled back.
                If Not Valida_Datos() Then Throw New Exception(_MsgError)
                lInicioTrans = True
                _Transaccion.BeginTransaction()
                ' Cargar_Orden must come first: it obtains _Orden_Id and builds all the DataTables
                ' that the following Insertar_* steps are called after.
                If Not Cargar_Orden() Then Throw New Exception(_MsgError)
                If Not Insertar_Ubicacion() Then Throw New Exception(_MsgError)
                If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
                If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
                If Not Insertar_Detalle_Impuesto() Then Throw New Exception(_MsgError)
                If Not Insertar_Forma_Pago() Then Throw New Exception(_MsgError)
                If Not Insertar_Servicio() Then Throw New Exception(_MsgError)
                If Not Insertar_Servicio_Impuesto() Then Throw New Exception(_MsgError)
            End If
            ' This step is shared by both branches and still runs inside the open transaction, so
            ' its failure also undoes the order.
            If Not Actualizar_Control_Monitoreo() Then Throw New Exception(_MsgError)
            _Transaccion.Commit()
            resultado = True
        Catch ex As Exception
            ' Every failure on the transaction path arrives here, including the exceptions built
            ' from _MsgError above, so partial writes are undone before logging.
            If lInicioTrans Then _Transaccion.RollBack()
            ' Logs the message under the operation name "Insert". _MsgError is then overwritten
            ' with the same text, so callers read one consistent message.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Insert")
            _MsgError = ex.Message
            resultado = False
        End Try
        Return resultado
    End Function
    Public Overrides Function Modify() As Boolean

    End Function
    Public Overrides Function Remove() As Boolean

    End Function
    Public Overrides Function ListKey() As Boolean

    End Function
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean

    End Function
    Protected Overrides Function GetNext_Identity() As Long

    End Function
    Protected Overrides Sub Record_Load()

    End Sub


    ''' <summary>
    ''' Builds fresh, empty DataTables with fixed schemas. Cargar_Orden addresses each cell by the
    ''' column names defined here, so a name used there but missing here throws ArgumentException
    ''' inside its Try.
    ''' </summary>
    Private Sub Crear_Estructuras_Tablas()
        _Encabezado = New DataTable()
        _Detalle = New DataTable()
        _Impuesto = New DataTable()
        _Pago = New DataTable()
        _Servicio = New DataTable()
        _ExpUbicacion = New DataTable()
        _Servicio_Impuesto = New DataTable()


        ' Table names tag each DataTable; they have no effect on how Cargar_Orden fills them.
        _Encabezado.TableName = "Encabezado"
        _Detalle.TableName = "Detalle"
        _Impuesto.TableName = "Impuesto"
        _Pago.TableName = "Pago"
        _Servicio.TableName = "Servicio"
        _ExpUbicacion.TableName = "Ubicacion"
        _Servicio_Impuesto.TableName = "Servicio_Impuesto"

        ' Header schema: typed columns make assignments convert on write, so a value that cannot
        ' convert (for example a non-numeric Cliente_Id string) throws during loading.
        _Encabezado.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Ubicacion_Id", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Id", Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Zona_Id", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Estatus_Id", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Fecha_Inicio", Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Fecha_Fin", Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Fecha_Activar", Type.GetType("System.DateTime")))
        _Encabezado.Columns.Add(New DataColumn("Usuario_Registro", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))
        _Encabezado.Columns.Add(New DataColumn("Num_SubOrdenes", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Suc_Factura", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Observaciones", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("TipoDoc", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Cliente_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Ubicacion_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Nivel1_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Nivel2_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Nivel3_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Nivel4_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Referencia", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Direccion", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Localidad", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Num_Localidad", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Color_Nombre", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Ubicacion_Lado", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Identificacion_Id", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("SubDoc_Id", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Eco_Venta_Id", Type.GetType("System.Int64")))
        _Encabezado.Columns.Add(New DataColumn("Orden_Tipo_Entrega", Type.GetType("System.String")))
        _Encabezado.Columns.Add(New DataColumn("Suc_Id_eCommerce", Type.GetType("System.Int32")))
        _Encabezado.Columns.Add(New DataColumn("Venta_Tarjeta_Valida", Type.GetType("System.Boolean")))

        ' Line schema: one row per ordered article. Price is stored net of tax, and both quantity
        ' columns receive the same value.
        _Detalle.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Detalle.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Detalle.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        _Detalle.Columns.Add(New DataColumn("Cant_Pedida", Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Cantidad", Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Precio_Unitario", Type.GetType("System.Double")))
        _Detalle.Columns.Add(New DataColumn("Suc_Factura", Type.GetType("System.Int32")))

        ' Tax schema: one row per tax per article, keyed like the line by company, branch, order
        ' and article.
        _Impuesto.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Impuesto.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        _Impuesto.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Impuesto.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Impuesto.Columns.Add(New DataColumn("Articulo_Id", Type.GetType("System.String")))
        _Impuesto.Columns.Add(New DataColumn("Impuesto_Id", Type.GetType("System.Int32")))
        _Impuesto.Columns.Add(New DataColumn("Impuesto_Porc", Type.GetType("System.Double")))
        _Impuesto.Columns.Add(New DataColumn("Cantidad", Type.GetType("System.Double")))
        _Impuesto.Columns.Add(New DataColumn("Impuesto_Precio", Type.GetType("System.Double")))
        _Impuesto.Columns.Add(New DataColumn("Impuesto_Porc_Original", Type.GetType("System.Double")))

        ' Payment schema: Cargar_Orden adds exactly one row here.
        _Pago.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Pago.Columns.Add(New DataColumn("Tipo_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Pago_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Suc_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Fecha", Type.GetType("System.DateTime")))
        _Pago.Columns.Add(New DataColumn("Numero", Type.GetType("System.String")))
        _Pago.Columns.Add(New DataColumn("Descripcion", Type.GetType("System.String")))
        _Pago.Columns.Add(New DataColumn("Aprobacion", Type.GetType("System.String")))
        _Pago.Columns.Add(New DataColumn("Moneda_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Tarjeta_Id", Type.GetType("System.Int32")))
        _Pago.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))
        _Pago.Columns.Add(New DataColumn("Total_Moneda", Type.GetType("System.Double")))
        _Pago.Columns.Add(New DataColumn("Total_TC", Type.GetType("System.Double")))

        ' Shipping service schema: holds net amount, tax and gross total of the delivery charge.
        _Servicio.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Servicio.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Servicio.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Servicio.Columns.Add(New DataColumn("Servicio_Id", Type.GetType("System.Int32")))
        _Servicio.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))
        _Servicio.Columns.Add(New DataColumn("Impuesto", Type.GetType("System.Double")))
        _Servicio.Columns.Add(New DataColumn("Total", Type.GetType("System.Double")))

        ' Per-tax breakdown schema for the shipping service; Cargar_Orden does not add rows to it.
        _Servicio_Impuesto.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("Orden_Id", Type.GetType("System.Int64")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("Servicio_Id", Type.GetType("System.Int32")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("Impuesto_Id", Type.GetType("System.Int32")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("Porc", Type.GetType("System.Double")))
        _Servicio_Impuesto.Columns.Add(New DataColumn("Monto", Type.GetType("System.Double")))

        ' Delivery location schema; Localidad and Lado receive single uppercase letters.
        _ExpUbicacion.Columns.Add(New DataColumn("Emp_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Ubicacion_Id", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Nombre", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Localidad", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Num_Localidad", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Nivel1_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Nivel2_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Nivel3_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Nivel4_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Barrio", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Color_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Lado", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Senas", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("CC_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Zona_Id", Type.GetType("System.Int32")))
        _ExpUbicacion.Columns.Add(New DataColumn("Observaciones", Type.GetType("System.String")))
        _ExpUbicacion.Columns.Add(New DataColumn("Fec_Ultima_Orden", Type.GetType("System.DateTime")))
    End Sub

    ''' <summary>
    ''' Fills the header, line, tax, payment, service and location tables from _Cols and gets the
    ''' order consecutive. Any exception is caught, its message is kept in _MsgError, and the method
    ''' returns False.
    ''' </summary>
    Private Function Cargar_Orden() As Boolean
        Dim resultado As Boolean
        Dim param_Empresa As TParametrosEmpresa
        Dim param_Sucursal As TParametrosSucursal
        Dim Sucursal_Id As Integer
        Dim regEncab As DataRow
        Dim regDet As DataRow
        Dim regImp As DataRow
        Dim dtImptos As DataTable
        Dim dTasaImptos As Double
        Dim id_moneda As Integer
        Dim moneda As TMoneda
        Dim regPago As DataRow
        Dim id_servicio As Integer
        Dim ValorSinImp As Decimal
        Dim regServ As DataRow
        Dim regUbic As DataRow


        Try
            ' Recreating the tables here discards any rows from a previous call on the same
            ' instance.
            Crear_Estructuras_Tablas()
            _Encabezado.Rows.Clear()
            _Detalle.Rows.Clear()
            _Impuesto.Rows.Clear()
            _Pago.Rows.Clear()

            _Orden_Id = 0
            ' The consecutive is per company and call center under the key "ORDEN"; a result of
            ' zero or less means the counter call failed.
            _Orden_Id = Contador_Orden_Sig(_Cols.Emp_Id, _Cols.CallCenter_Id, "ORDEN")
            If _Orden_Id <= 0 Then
                ' A primary key violation reported by the counter becomes a distinct retry
                ' message, separating a collision on the consecutive from other failures.
                If _MsgError.Contains("Violation of PRIMARY KEY constraint") Then Throw New Exception("Reintentar generar orden")
                Throw New Exception("No se pudo obtener el consecutivo de la orden")
            End If

            _AplicaComprometidoExpress = False
            param_Empresa = New TParametrosEmpresa(_Transaccion.Conexion)
            ' Any parameter value other than "SI", including a missing one, leaves
            ' _AplicaComprometidoExpress False.
            _AplicaComprometidoExpress = IIf(param_Empresa.ParametroValor(_Cols.Emp_Id, "Comprometer_Existencia_Express_Preventa") = "SI", True, False)

            ' Pads the location id to 13 characters with leading zeros and prefixes "EC", for
            ' example "4521" becomes "EC0000000004521". This changes _Cols itself. An id longer
            ' than 13 characters gives StrDup a negative count, which throws ArgumentException, so
            ' a second call on the same record fails.
            _Cols.Ubicacion.ID = "EC" & StrDup(13 - _Cols.Ubicacion.ID.ToString.Length, "0") & _Cols.Ubicacion.ID

            param_Sucursal = New TParametrosSucursal(_Transaccion.Conexion)

            ' Express ("EX") deliveries use the e-commerce branch and other types use the
            ' invoicing branch. This branch drives the default client, tax lookup and the Suc_Id
            ' of tax, line and payment rows.
            Sucursal_Id = If(_Cols.Orden_Tipo_Entrega = "EX", _Cols.Suc_Id, _Cols.Orden_Suc_Factura)

            regEncab = Nothing
            regEncab = _Encabezado.NewRow()
            regEncab("Emp_Id") = _Cols.Emp_Id
            regEncab("CC_Id") = _Cols.CallCenter_Id
            regEncab("Orden_Id") = _Orden_Id
            regEncab("Ubicacion_Id") = _Cols.Ubicacion.ID
            ' On success the parameter value comes back through MSG_Error and is converted into
            ' the Int64 Cliente_Id column; when the parameter is not found the client is 0.
            If param_Sucursal.ObtieneParametroSucursal(_Cols.Emp_Id, Sucursal_Id, "Cliente_Default") Then
                regEncab("Cliente_Id") = param_Sucursal.MSG_Error
            Else
                regEncab("Cliente_Id") = 0
            End If
            regEncab("Zona_Id") = _Cols.Ubicacion.Zona_Id
            ' Header constants: status "O", all three dates set to the current time, user
            ' "sistema_web", one sub-order and document type 0.
            regEncab("Estatus_Id") = "O"
            regEncab("Fecha_Inicio") = Now
            regEncab("Fecha_Fin") = Now
            regEncab("Fecha_Activar") = Now
            regEncab("Usuario_Registro") = "sistema_web"
            regEncab("Total") = _Cols.Total
            regEncab("Num_SubOrdenes") = 1
            regEncab("Suc_Factura") = Sucursal_Id
            regEncab("Observaciones") = _Cols.Observacion
            regEncab("TipoDoc") = 0
            regEncab("Cliente_Nombre") = _Cols.Cliente_Nombre
            regEncab("Ubicacion_Nombre") = _Cols.Ubicacion.Nombre
            regEncab("Nivel1_Nombre") = _Cols.Ubicacion.Nivel1_Nombre
            regEncab("Nivel2_Nombre") = _Cols.Ubicacion.Nivel2_Nombre
            regEncab("Nivel3_Nombre") = _Cols.Ubicacion.Nivel3_Nombre
            regEncab("Nivel4_Nombre") = _Cols.Ubicacion.Nivel4_Nombre
            regEncab("Referencia") = _Cols.Ubicacion.Referencia
            regEncab("Direccion") = _Cols.Ubicacion.Ubicacion_Senas
            regEncab("Localidad") = _Cols.Ubicacion.Localidad
            regEncab("Num_Localidad") = _Cols.Ubicacion.NumLocalidad
            regEncab("Color_Nombre") = _Cols.Ubicacion.Color_Nombre
            regEncab("Ubicacion_Lado") = _Cols.Ubicacion.Lado
            ' A null identification is stored as an empty string rather than DBNull.
            regEncab("Identificacion_Id") = If(String.IsNullOrEmpty(_Cols.Identificacion_Id), String.Empty, _Cols.Identificacion_Id)
            regEncab("SubDoc_Id") = _Cols.SubDocumento_Id
            regEncab("Eco_Venta_Id") = _Cols.Eco_Venta_Id
            regEncab("Orden_Tipo_Entrega") = _Cols.Orden_Tipo_Entrega
            regEncab("Suc_Id_eCommerce") = _Cols.Suc_Id
            regEncab("Venta_Tarjeta_Valida") = _Cols.Venta_Tarjeta_Valida
            _Encabezado.Rows.Add(regEncab)
            ' Each input line yields one line row plus one tax row per tax that applies to its
            ' article at the chosen branch.
            For Each itemDet As TRegExpOrdenDetalle In _Cols.DetalleOrden
                dTasaImptos = 0
                ' Nothing means no taxes apply; dTasaImptos then stays 0, so the price is divided
                ' by 1 and stored unchanged.
                dtImptos = Determina_Impuestos(_Cols.Emp_Id, Sucursal_Id, itemDet.Articulo_Id)
                If Not IsNothing(dtImptos) Then
                    ' Sums every tax percentage into one combined rate. For taxes of 13 and 2, the
                    ' rate is 15. An empty but non-Nothing table makes Compute return DBNull,
                    ' whose conversion to Double throws, so the method returns False.
                    dTasaImptos = dtImptos.Compute("Sum(Impuesto_Porcentaje)", "")
                    For Each regImptos As DataRow In dtImptos.Rows
                        'REGISTRAR IMPUESTO
                        regImp = _Impuesto.NewRow()
                        regImp("Emp_Id") = _Cols.Emp_Id
                        regImp("Suc_Id") = Sucursal_Id
                        regImp("Orden_Id") = _Orden_Id
                        regImp("CC_Id") = _Cols.CallCenter_Id
                        regImp("Articulo_Id") = itemDet.Articulo_Id
                        regImp("Impuesto_Id") = regImptos("Impuesto_Id")
                        regImp("Impuesto_Porc") = regImptos("Impuesto_Porcentaje")
                        regImp("Cantidad") = itemDet.Cantidad
                        ' Stores the net unit price, divided by the combined rate rather than this
                        ' tax's own rate. With a price of 115 and a rate of 15, each tax row holds
                        ' 100.
                        regImp("Impuesto_Precio") = itemDet.Precio_Unitario / ((dTasaImptos / 100) + 1)
                        ' Current and original percentage start equal when the order is loaded.
                        regImp("Impuesto_Porc_Original") = regImptos("Impuesto_Porcentaje")
                        _Impuesto.Rows.Add(regImp)
                    Next
                End If
                'REGISTRAR DETALLE
                regDet = _Detalle.NewRow()
                regDet("Emp_Id") = _Cols.Emp_Id
                regDet("Suc_Id") = Sucursal_Id
                regDet("Orden_Id") = _Orden_Id
                regDet("CC_Id") = _Cols.CallCenter_Id
                regDet("Articulo_Id") = itemDet.Articulo_Id
                ' Requested and actual quantity are both the ordered amount at load time.
                regDet("Cant_Pedida") = itemDet.Cantidad
                regDet("Cantidad") = itemDet.Cantidad
                ' Same net price as the tax rows: 113 at a 13 percent combined rate gives 100.
                regDet("Precio_Unitario") = itemDet.Precio_Unitario / ((dTasaImptos / 100) + 1)
                ' Unlike Suc_Id above, this always uses the e-commerce branch, whatever the
                ' delivery type.
                regDet("Suc_Factura") = _Cols.Suc_Id
                _Detalle.Rows.Add(regDet)
            Next

            'OBTENER MONEDA NACIONAL
            id_moneda = 0
            ' Looks up the company's base currency; when ListBase returns False the payment
            ' currency stays 0.
            moneda = New TMoneda(_Transaccion.Conexion)
            moneda.Col.Emp_Id = _Cols.Emp_Id
            If moneda.ListBase() Then id_moneda = moneda.Col.Moneda_Id
            'AGREGAR EL PAGO, FORMA DE: TARJETA DE CREDITO
            regPago = _Pago.NewRow()
            regPago("Emp_Id") = _Cols.Emp_Id
            regPago("CC_Id") = _Cols.CallCenter_Id
            regPago("Orden_Id") = _Orden_Id
            regPago("Tipo_Id") = 2 'CREDITO
            regPago("Pago_Id") = 1
            regPago("Suc_Id") = Sucursal_Id
            regPago("Fecha") = Now
            regPago("Numero") = _Cols.Pago_NumTarjeta
            regPago("Descripcion") = _Cols.Ubicacion.Nombre
            regPago("Aprobacion") = ""
            regPago("Moneda_Id") = id_moneda
            regPago("Tarjeta_Id") = _Cols.Pago_Tarjeta_Id
            regPago("Total") = _Cols.Total
            regPago("Total_Moneda") = _Cols.Total
            regPago("Total_TC") = 1
            _Pago.Rows.Add(regPago)

            'CARGAR SERVICIO
            id_servicio = 0
            ValorSinImp = 0
            ' Only the first returned row is used, for both the service id and its single tax
            ' percentage.
            dtImptos = Determina_Impuestos_Servicio(_Cols.Emp_Id, _Cols.CallCenter_Id)
            If Not IsNothing(dtImptos) Then
                If dtImptos.Rows.Count > 0 Then
                    id_servicio = dtImptos.Rows(0).Item("Servicio_Id")
                    dTasaImptos = dtImptos.Rows(0).Item("Impuesto_Porcentaje")
                    ValorSinImp = _Cols.Monto_Envio / ((dTasaImptos / 100) + 1)
                End If
            End If

            ' The service row is added even when no tax row exists. Then Servicio_Id and Monto are
            ' 0, and the whole shipping charge lands in Impuesto.
            regServ = _Servicio.NewRow()
            regServ("Emp_Id") = _Cols.Emp_Id
            regServ("CC_Id") = _Cols.CallCenter_Id
            regServ("Orden_Id") = _Orden_Id
            regServ("Servicio_Id") = id_servicio
            regServ("Monto") = ValorSinImp
            ' ValorSinImp is Decimal, so it is converted back to Double before subtracting from
            ' the Double shipping amount.
            regServ("Impuesto") = _Cols.Monto_Envio - CType(ValorSinImp, Double)
            regServ("Total") = _Cols.Monto_Envio
            _Servicio.Rows.Add(regServ)

            'CARGAR UBICACION
            regUbic = _ExpUbicacion.NewRow()
            regUbic("Emp_Id") = _Cols.Emp_Id
            regUbic("Ubicacion_Id") = _Cols.Ubicacion.ID
            regUbic("Nombre") = _Cols.Ubicacion.Nombre
            ' Keeps only the first letter in uppercase, so "norte" becomes "N"; an empty Localidad
            ' stays empty.
            regUbic("Localidad") = Mid(_Cols.Ubicacion.Localidad.ToUpper, 1, 1)
            regUbic("Num_Localidad") = _Cols.Ubicacion.NumLocalidad
            regUbic("Nivel1_Id") = _Cols.Ubicacion.Nivel1_Id
            regUbic("Nivel2_Id") = _Cols.Ubicacion.Nivel2_Id
            regUbic("Nivel3_Id") = _Cols.Ubicacion.Nivel3_Id
            regUbic("Nivel4_Id") = _Cols.Ubicacion.Nivel4_Id
            regUbic("Barrio") = _Cols.Ubicacion.Referencia
            regUbic("Color_Id") = _Cols.Ubicacion.Color_Id
            ' Same one-letter reduction for the side of the street, for example "izquierdo"
            ' becomes "I".
            regUbic("Lado") = Mid(_Cols.Ubicacion.Lado.ToUpper, 1, 1)
            regUbic("Senas") = _Cols.Ubicacion.Ubicacion_Senas
            regUbic("CC_Id") = _Cols.CallCenter_Id
            regUbic("Zona_Id") = _Cols.Ubicacion.Zona_Id
            regUbic("Observaciones") = _Cols.Ubicacion.Ubicacion_Observaciones
            ' Marks the location as last used now, alongside the order being created.
            regUbic("Fec_Ultima_Orden") = Now
            _ExpUbicacion.Rows.Add(regUbic)
            resultado = True
        Catch ex As Exception
            ' The message is all that Insert receives; it rethrows it as a new exception, which
            ' triggers the rollback.
            _MsgError = ex.Message
            resultado = False
        End Try
        Return resultado
    End Function


End Class
