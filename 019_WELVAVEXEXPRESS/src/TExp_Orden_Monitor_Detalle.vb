' Builds the detail rows for an order monitor. It queries time-analysis rows joined to the order
' header, the suborder header, the branch and, optionally, the courier. It then loads the
' company's stage thresholds through TTiempo. Durations stored as dates counted from 1900-01-01
' become TimeSpans, and each result row becomes one TRegExp_Orden_Monitor_Detalle. Every failure,
' whether the query fails to open or an exception is raised, leaves the result as Nothing. The
' message is then stored in _MsgError and passed to Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos

Public Class TExp_Orden_Monitor_Detalle
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    Private _Cols As TRegExp_Orden_Monitor_Detalle = New WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Detalle
    ''' <summary>
    ''' Shadows hides the base member of the same name, so code that holds this object as a
    ''' TManagerTable reaches the base member, not this typed record.
    ''' </summary>
    Public Shadows Property Col As TRegExp_Orden_Monitor_Detalle
        Get
            Return _Cols
        End Get
        Set(ByVal pValor As TRegExp_Orden_Monitor_Detalle)
            _Cols = pValor
        End Set
    End Property

    ''' <summary>
    ''' The connection goes to the base class; the query below reads it back through
    ''' _Transaccion.Conexion.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' pOrdenGrupo is matched against Eco_Venta_Id when pEsEcommerce is True, otherwise against
    ''' Orden_Id. The result has one record per joined row, an empty list when nothing matches, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function Obtener_Detalles_Orden(pEmpresaId As Integer, pCallCenterId As Integer, pEsEcommerce As Boolean, pOrdenGrupo As Long) As List(Of WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Detalle)
        Dim _Return_Monitor As New List(Of WELVAVEX.AccesoTablas.TRegExp_Orden_Monitor_Detalle)

        Try
            '-- Obtener detalles basicos de la orden

            '-- Datos
            Dim OrdenSql As New TCase(New TField("", ""), New TValue(0), "Factura")
            ' Yields 1 when the order's Orden_Suc_Factura equals the suborder's branch and 0
            ' otherwise, under the alias Factura. The loop reads it with CBool, so 1 becomes True.
            OrdenSql.AddWhen(New TField("OE", "Orden_Suc_Factura"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"), New TValue(1))

            ' A simple CASE on Orden_Ecommerce: a value of 1 returns Orden_Cliente, and any other
            ' value falls back to Orden_Ubicacion_Nombre.
            Dim Cliente As New TCase(New TField("OE", "Orden_Ecommerce"), New TField("OE", "Orden_Ubicacion_Nombre"), "Cliente_Nombre")
            Cliente.AddWhen(New TValue(1), New TField("OE", "Orden_Cliente"))

            '-- Relaciones
            Dim Orden_Encabezado As New TJoin(TTipoJoin.Inner, "Exp_Orden_Encabezado_Par", "OE", True)
            ' Inner join on company, call center and order, so analysis rows without a matching
            ' order header are dropped.
            Orden_Encabezado.Where(New TField("OE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Orden_Encabezado.Where(New TField("OE", "CC_Id"), OperadoresFiltros.Igual, New TField("A", "CC_id"))
            Orden_Encabezado.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' Suc_Id comes from the analysis row, so each analysis row pairs only with the
            ' suborder of its own branch.
            Dim Suborden_Encabezado As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "SE", True)
            Suborden_Encabezado.Where(New TField("SE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Suborden_Encabezado.Where(New TField("SE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Suborden_Encabezado.Where(New TField("SE", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))
            Suborden_Encabezado.Where(New TField("SE", "CC_ID"), OperadoresFiltros.Igual, New TField("A", "CC_id"))

            ' The branch is joined through the suborder alias SE rather than through A.
            Dim Sucursal As New TJoin(TTipoJoin.Inner, "Sucursal", "SU", True)
            Sucursal.Where(New TField("SU", "Emp_Id"), OperadoresFiltros.Igual, New TField("SE", "Emp_Id"))
            Sucursal.Where(New TField("SU", "Suc_Id"), OperadoresFiltros.Igual, New TField("SE", "Suc_Id"))

            ' Left join: orders with no courier keep their row, and Repartidor_Nombre comes back
            ' null, which the loop turns into an empty string.
            Dim Orden_Repartidor As New TJoin(TTipoJoin.Left, "Exp_Repartidor", "ER", True)
            Orden_Repartidor.Where(New TField("ER", "Emp_id"), OperadoresFiltros.Igual, New TField("OE", "Emp_Id"))
            Orden_Repartidor.Where(New TField("ER", "CC_Id"), OperadoresFiltros.Igual, New TField("OE", "CC_Id"))
            Orden_Repartidor.Where(New TField("ER", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("OE", "Repartidor_Id"))

            '-- Consulta principal
            Dim _Datos As New TQuery(_Transaccion.Conexion)
            ' The loop reads these columns back by name, including the CASE aliases Factura and
            ' Cliente_Nombre, so renaming any of them means changing the loop too.
            _Datos.Selected(New TField("OE", "Orden_Id"))
            _Datos.Selected(New TField("SE", "Suc_Id"))
            _Datos.Selected(New TField("SU", "Suc_Nombre"))
            _Datos.Selected(New TField("OE", "Estatus_id"))
            _Datos.Selected(New TField("A", "Duro_Orden"))
            _Datos.Selected(New TField("A", "Duro_Despacho"))
            _Datos.Selected(New TField("A", "Duro_Factura"))
            _Datos.Selected(New TField("A", "Duro_Ruta"))
            _Datos.Selected(New TField("A", "Estimado"))
            _Datos.Selected(OrdenSql)
            _Datos.Selected(New TField("SE", "Suborden_Mov_Id"))
            _Datos.Selected(New TField("OE", "Orden_Inicio_Registro"))
            _Datos.Selected(New TField("OE", "Orden_Tipo_Entrega"))
            _Datos.Selected(Cliente)
            _Datos.Selected(New TField("OE", "Orden_Nivel1_Nombre"))
            _Datos.Selected(New TField("OE", "Orden_Nivel2_Nombre"))
            _Datos.Selected(New TField("OE", "Orden_Nivel3_Nombre"))
            _Datos.Selected(New TField("OE", "Orden_Nivel4_Nombre"))
            _Datos.Selected(New TField("OE", "Orden_Ubicacion_Referencia"))
            _Datos.Selected(New TField("OE", "Orden_Ubicacion_Direccion"))
            _Datos.Selected(New TField("OE", "Orden_Observaciones"))
            _Datos.Selected(New TField("ER", "Repartidor_Nombre"))

            _Datos.From(New TFrom("Exp_Analisis_Tiempos_PAR", "A", True))
            _Datos.From(Orden_Encabezado)
            _Datos.From(Suborden_Encabezado)
            _Datos.From(Sucursal)
            _Datos.From(Orden_Repartidor)

            ' Only analysis rows whose Estatus is the literal "Totales" are used.
            _Datos.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmpresaId))
            _Datos.Where(New TField("A", "CC_id"), OperadoresFiltros.Igual, New TValue(pCallCenterId))
            _Datos.Where(New TField("A", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))
            _Datos.OrdenBy(New TField("OE", "Orden_Id"), TipoOrden.Descendente)

            ' Adds the last filter, so a single order, or every order of one e-commerce sale, is
            ' returned, newest Orden_Id first.
            If pEsEcommerce Then
                _Datos.Where(New TField("OE", "Eco_Venta_Id"), OperadoresFiltros.Igual, New TValue(pOrdenGrupo))
            Else
                _Datos.Where(New TField("OE", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrdenGrupo))
            End If

            If _Datos.Open Then
                If _Datos.RowCount > 0 Then
                    ' Duration columns hold a date whose distance from this reference is the
                    ' elapsed time. For example, 1900-01-01 00:12:30 gives 750 seconds, which is
                    ' 00:12:30.
                    Dim _DateTimeNullValue As Date = New DateTime(1900, 1, 1)
                    '-- Obtener los tiempos registrado por empresa
                    Dim _Tiempos = New TTiempo(_Transaccion.Conexion)
                    ' Obtener_Tiempos_Por_Empresa takes no arguments, so the company must be set
                    ' on Col before the call.
                    _Tiempos.Col.Emp_id = pEmpresaId
                    Dim ListTiempos As List(Of TRegTiempo) = _Tiempos.Obtener_Tiempos_Por_Empresa()

                    ' First throws when the company has no entry for a status code (O, D, F or R).
                    ' The Catch then handles it, so the whole method returns Nothing.
                    Dim Orden_Creada As TRegTiempo = (From t In ListTiempos Where t.Estatus_Id = "O").First()
                    Dim Despacho_Creado As TRegTiempo = (From t In ListTiempos Where t.Estatus_Id = "D").First()
                    Dim Factura_Creada As TRegTiempo = (From t In ListTiempos Where t.Estatus_Id = "F").First()
                    Dim Ruta_Creada As TRegTiempo = (From t In ListTiempos Where t.Estatus_Id = "R").First()
                    '-----------------------------------------------------------------------------------
                    '-- Obtener tiempos 
                    '-----------------------------------------------------------------------------------
                    Dim _TiempoDespachoCambio As TimeSpan = TimeSpan.FromSeconds((Despacho_Creado.Cambio - _DateTimeNullValue).TotalSeconds)
                    ' The change and maximum thresholds are computed once, outside the loop, and
                    ' every record gets the same values.
                    Dim _TiempoDespachoMaximo As TimeSpan = TimeSpan.FromSeconds((Despacho_Creado.Maximo - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoFacturaCambio As TimeSpan = TimeSpan.FromSeconds((Factura_Creada.Cambio - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoFacturaMaximo As TimeSpan = TimeSpan.FromSeconds((Factura_Creada.Maximo - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoOrdenCambio As TimeSpan = TimeSpan.FromSeconds((Orden_Creada.Cambio - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoOrdenMaximo As TimeSpan = TimeSpan.FromSeconds((Orden_Creada.Maximo - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoRutaCambio As TimeSpan = TimeSpan.FromSeconds((Ruta_Creada.Cambio - _DateTimeNullValue).TotalSeconds)
                    Dim _TiempoRutaMaximo As TimeSpan = TimeSpan.FromSeconds((Ruta_Creada.Maximo - _DateTimeNullValue).TotalSeconds)

                    ' Declared outside the loop and overwritten on every row before use.
                    Dim _TiempoDespacho As TimeSpan
                    Dim _TiempoFactura As TimeSpan
                    Dim _TiempoOrden As TimeSpan
                    Dim _TiempoRuta As TimeSpan

                    ' Each record joins reference and address with a space for Direccion.
                    ' Tiempo_Retraso is the sum of the four stage durations, so 0:05 + 0:10 + 0:03
                    ' + 0:20 gives 0:38. Tipo_Entrega is "Domicilio" only when Orden_Tipo_Entrega
                    ' is "EX" and "Tienda" for any other value.
                    For Each rDetail As DataRow In _Datos.Data.Rows
                        '-----------------------------------------------------------------------------------
                        '-- Obtener timpos de la orden 
                        '-----------------------------------------------------------------------------------
                        _TiempoDespacho = TimeSpan.FromSeconds(CDate(rDetail("Duro_Despacho")).Subtract(_DateTimeNullValue).TotalSeconds)
                        ' CDate, CStr and CInt throw on a DBNull column; only Repartidor_Nombre is
                        ' null-checked, so a null elsewhere ends in the Catch.
                        _TiempoFactura = TimeSpan.FromSeconds(CDate(rDetail("Duro_Factura")).Subtract(_DateTimeNullValue).TotalSeconds)
                        _TiempoOrden = TimeSpan.FromSeconds(CDate(rDetail("Duro_Orden")).Subtract(_DateTimeNullValue).TotalSeconds)
                        _TiempoRuta = TimeSpan.FromSeconds(CDate(rDetail("Duro_Ruta")).Subtract(_DateTimeNullValue).TotalSeconds)
                        '-----------------------------------------------------------------------------------

                        _Return_Monitor.Add(New TRegExp_Orden_Monitor_Detalle With {
                            .Cliente_Nombre = CStr(rDetail("Cliente_Nombre")),
                            .Direccion = $"{rDetail("Orden_Ubicacion_Referencia")} {rDetail("Orden_Ubicacion_Direccion")}",
                            .Estatus = CStr(rDetail("Estatus_id")),
                            .Factura = CBool(rDetail("Factura")),
                            .Fecha_Registro = CDate(rDetail("Orden_Inicio_Registro")),
                            .Mov_Id = CInt(rDetail("Suborden_Mov_Id")),
                            .Nivel1_Nombre = CStr(rDetail("Orden_Nivel1_Nombre")),
                            .Nivel2_Nombre = CStr(rDetail("Orden_Nivel2_Nombre")),
                            .Nivel3_Nombre = CStr(rDetail("Orden_Nivel3_Nombre")),
                            .Nivel4_Nombre = CStr(rDetail("Orden_Nivel4_Nombre")),
                            .Observaciones = CStr(rDetail("Orden_Observaciones")),
                            .OrdenId = CLng(rDetail("Orden_Id")),
                            .Repartidor = CStr(If(rDetail.IsNull("Repartidor_Nombre"), String.Empty, rDetail("Repartidor_Nombre"))),
                            .Suc_Id = CInt(rDetail("Suc_Id")),
                            .Suc_Nombre = CStr(rDetail("Suc_Nombre")),
                            .Tiempo_Despacho = _TiempoDespacho,
                            .Tiempo_Cambio_Despacho = _TiempoDespachoCambio,
                            .Tiempo_Maximo_Despacho = _TiempoDespachoMaximo,
                            .Tiempo_Factura = _TiempoFactura,
                            .Tiempo_Cambio_Factura = _TiempoFacturaCambio,
                            .Tiempo_Maximo_Factura = _TiempoFacturaMaximo,
                            .Tiempo_Orden = _TiempoOrden,
                            .Tiempo_Cambio_Orden = _TiempoOrdenCambio,
                            .Tiempo_Maximo_Orden = _TiempoOrdenMaximo,
                            .Tiempo_Ruta = _TiempoRuta,
                            .Tiempo_Cambio_Ruta = _TiempoRutaCambio,
                            .Tiempo_Maximo_Ruta = _TiempoRutaMaximo,
                            .Tiempo_Retraso = _TiempoOrden + _TiempoDespacho + _TiempoFactura + _TiempoRuta,
                            .Tiempo_Estimado = TimeSpan.FromSeconds(CDate(rDetail("Estimado")).Subtract(_DateTimeNullValue).TotalSeconds),
                            .Tipo_Entrega = If(rDetail("Orden_Tipo_Entrega") = "EX", "Domicilio", "Tienda")
                        })
                    Next
                End If
            Else
                '-- Error
                _Return_Monitor = Nothing
                ' A failed Open records the query's own error message, and the caller sees
                ' Nothing.
                Save_Msg(Me, _Datos.MSG_Error, "Obtener_Detalles_Orden")
                MyBase._MsgError = _Datos.MSG_Error
            End If
        Catch ex As Exception
            ' Any exception, including a failed conversion or a missing threshold, replaces a
            ' partly filled list with Nothing.
            MyBase._MsgError = ex.Message
            Save_Msg(Me, ex.Message, "Obtener_Detalles_Orden")
            _Return_Monitor = Nothing
        End Try

        ' Callers must tell Nothing (failure) apart from an empty list (no matching rows).
        Return _Return_Monitor
    End Function
End Class
