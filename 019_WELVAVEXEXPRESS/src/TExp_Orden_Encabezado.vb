' Loads one express order header, found by company, cost centre and order number, into the shared
' _Cols record together with the names of its branch, courier and status, and hands out its detail
' lines through TExp_Orden_Encabezado_Par. A caller sets Col.Emp_Id, CC_Id and Orden_Id, then
' calls ListKey. On a hit, the query result becomes _Data and Record_Load copies its first row
' over _Cols, keys included. Listar_Ordenes_A_Pantalla needs only those three keys, not a prior
' ListKey. Both methods report trouble through _MsgError, and ListKey also logs it with Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

''' <summary>
''' Express orders that are not paired (Exp_Orden_Encabezado), read as TExp_Orden_Encabezado_Par
''' reads Exp_Orden_Encabezado_Par. _Cols carries the key values in and receives the loaded row.
''' </summary>
Public Class TExp_Orden_Encabezado
    Inherits TManagerTable

    ''' <summary>
    ''' Serves as both input and output: ListKey reads its three keys, and after a successful load
    ''' it holds only what Initialize and Record_Load put there, so values set beforehand beyond the
    ''' keys are lost.
    ''' </summary>
    Private _Cols As New TRegExp_Orden_Encabezado

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    Public Property Col() As TRegExp_Orden_Encabezado
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegExp_Orden_Encabezado)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the order identified by _Cols.Emp_Id, CC_Id and Orden_Id with its branch, courier and
    ''' status names. Returns True and fills _Cols only when a row is found.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Q As New TQuery(_Transaccion.Conexion)
            ' All three joins are left joins, so the order row comes back even when no branch,
            ' courier or status row matches. The TIsNull selections below then supply fallback
            ' names. The branch is matched through Orden_Suc_Factura against Suc_Id.
            Dim J0 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            J0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            J0.Where(New TField("A", "Orden_Suc_Factura"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))
            ' The courier must match on company, cost centre and courier number, while the status
            ' join below matches only company and Estatus_id, so status names are looked up per
            ' company whatever the cost centre.
            Dim J1 As New TJoin(TTipoJoin.Left, "Exp_Repartidor", "R", True)
            J1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            J1.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("R", "CC_Id"))
            J1.Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("R", "Repartidor_Id"))
            Dim J2 As New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            J2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            J2.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))
            With Q
                .Selected(New TField("A", "*"))
                ' Example: an order whose Repartidor_Id has no Exp_Repartidor row comes back with
                ' Repartidor_Nombre = "Sin Asignar Repartidor"; a missing branch gives
                ' Suc_NombreFact = "ND" and a missing status gives an empty Estatus_Nombre. These
                ' aliases are the column names Record_Load checks for.
                .Selected(New TIsNull(New TField("S", "Suc_Nombre"), New TValue("ND"), "Suc_NombreFact"))
                .Selected(New TIsNull(New TField("R", "Repartidor_Nombre"), New TValue("Sin Asignar Repartidor"), "Repartidor_Nombre"))
                .Selected(New TIsNull(New TField("ES", "Estatus_Nombre"), New TValue(""), "Estatus_Nombre"))
                .From(New TFrom("Exp_Orden_Encabezado", "A", True))
                .From(J0)
                .From(J1)
                .From(J2)
                ' The three key filters are combined, so nothing is loaded if any key in _Cols is
                ' unset or wrong; if several rows still match, Record_Load reads only the first.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))
                ' Three outcomes: rows found returns True; an empty result sets _Eof and "No hay
                ' datos" without logging; a failed Open logs the query error and leaves _Eof as it
                ' was, so _Eof alone does not tell a failure from an earlier result.
                If .Open Then
                    If .RowCount > 0 Then
                        _Eof = False
                        ' The result table is added after Clear() and before Record_Load, because
                        ' Record_Load reads _Data.Tables(0).
                        Clear()
                        _Data.Tables.Add(.Data)
                        Record_Load()
                        Return True
                    End If
                    _Eof = True
                    _MsgError = "No hay datos"
                    Return False
                End If
                Save_Msg(Me, .MSG_Error, "ListKey")
                _MsgError = .MSG_Error
                Return False
            End With
        Catch ex As Exception
            ' This also catches exceptions from Record_Load, such as a conversion failing on a
            ' NULL column, so a found row can still end in False.
            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The detail lines of the order in _Cols, read from the non-paired tables.
    ''' </summary>
    Public Function Listar_Ordenes_A_Pantalla() As List(Of TRegExpOrdenes_A_Pantalla)
        ' The detail reader shares this object's connection and is given only the three keys, so
        ' this works without a prior ListKey.
        Dim Orden_Par As New TExp_Orden_Encabezado_Par(_Transaccion.Conexion)
        Orden_Par.Col.Emp_Id = _Cols.Emp_Id
        Orden_Par.Col.CC_Id = _Cols.CC_Id
        Orden_Par.Col.Orden_Id = _Cols.Orden_Id
        Listar_Ordenes_A_Pantalla = Orden_Par.Listar_Ordenes_A_Pantalla("")
        ' _MsgError takes the inner reader's message on every call, success included.
        _MsgError = Orden_Par.MSG_Error
    End Function

    ''' <summary>
    ''' Copies row 0 of _Data.Tables(0) into a freshly initialized _Cols. Columns named Orden_...
    ''' land in properties without that prefix, and a few are renamed outright (Consecutivo_Reparto
    ''' to Reparto, SubDoc_Id to Orden_SubDoc_Id, Venta_Tarjeta_Valida to Tarjeta_Valida). CInt,
    ''' CDate, CStr and the other conversions throw on DBNull, so every column read here must hold a
    ''' value.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        ' Columnas para los registros.
        _Cols.Initialize()
        ' Transferir los datos de la Base de Datos hacia nuestro registro de columnas.
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CInt(.Item("Emp_Id"))
            _Cols.CC_Id = CInt(.Item("CC_Id"))
            _Cols.Orden_Id = CInt(.Item("Orden_Id"))
            _Cols.Ubicacion_Id = CStr(.Item("Ubicacion_Id"))
            _Cols.Cliente_Id = CInt(.Item("Cliente_Id"))
            _Cols.Zona_Id = CInt(.Item("Zona_Id"))
            _Cols.Repartidor_Id = CInt(.Item("Repartidor_Id"))
            _Cols.Estatus_id = CStr(.Item("Estatus_id"))
            _Cols.Inicio_Registro = CDate(.Item("Orden_Inicio_Registro"))
            _Cols.Fin_Registro = CDate(.Item("Orden_Fin_Registro"))
            _Cols.Fec_Activar = CDate(.Item("Orden_Fec_Activar"))
            _Cols.Fec_Despacho = CDate(.Item("Orden_Fec_Despacho"))
            _Cols.Fec_Factura = CDate(.Item("Orden_Fec_Factura"))
            _Cols.Fec_Ruta = CDate(.Item("Orden_Fec_Ruta"))
            _Cols.Fec_Borrado = CDate(.Item("Orden_Fec_Borrado"))
            _Cols.Fec_Terminada = CDate(.Item("Orden_Fec_Terminada"))
            _Cols.Fec_Pospuesto = CDate(.Item("Orden_Fec_Pospuesto"))
            _Cols.Fec_Modificado = CDate(.Item("Orden_Fec_Modificado"))
            _Cols.Usuario_Registro = CStr(.Item("Orden_Usuario_Registro"))
            _Cols.Usuario_Borrado = CStr(.Item("Orden_Usuario_Borrado"))
            _Cols.Usuario_Modificado = CStr(.Item("Orden_Usuario_Modificado"))
            _Cols.Total = CDbl(.Item("Orden_Total"))
            _Cols.Num_SubOrdenes = CInt(.Item("Orden_Num_SubOrdenes"))
            _Cols.Suc_Factura = CInt(.Item("Orden_Suc_Factura"))
            _Cols.Req_Factura = CBool(.Item("Orden_Req_Factura"))
            _Cols.MonederoTarj_id = CStr(.Item("MonederoTarj_id"))
            _Cols.Observaciones = CStr(.Item("Orden_Observaciones"))
            _Cols.Reparto = CInt(.Item("Consecutivo_Reparto"))
            _Cols.Fec_Ruta_Prom = CDate(.Item("Orden_Fec_Ruta_Prom"))
            _Cols.CF_Id = CInt(.Item("CF_Id"))
            _Cols.CF_Tarjeta_Id = CStr(.Item("CF_Tarjeta_Id"))
            _Cols.Redondeo = CDbl(.Item("Orden_Redondeo"))
            _Cols.Cambio_Efectivo = CDbl(.Item("Orden_Cambio_Efectivo"))
            _Cols.Descuento_Total = CDbl(.Item("Orden_Descuento_Total"))
            _Cols.Descuento_Exento = CDbl(.Item("Orden_Descuento_Exento"))
            _Cols.Descuento_Gravado = CDbl(.Item("Orden_Descuento_Gravado"))
            _Cols.Porc_Desc_Global = CDbl(.Item("Orden_Porc_Desc_Global"))
            _Cols.TipoDoc = CInt(.Item("Orden_TipoDoc"))
            _Cols.Cliente = CStr(.Item("Orden_Cliente"))
            _Cols.Nota_Encabezado = CStr(.Item("Orden_Nota_Encabezado"))
            _Cols.Nota_Pie = CStr(.Item("Orden_Nota_Pie"))
            _Cols.Ubicacion_Nombre = CStr(.Item("Orden_Ubicacion_Nombre"))
            _Cols.Nivel1_Nombre = CStr(.Item("Orden_Nivel1_Nombre"))
            _Cols.Nivel2_Nombre = CStr(.Item("Orden_Nivel2_Nombre"))
            _Cols.Nivel3_Nombre = CStr(.Item("Orden_Nivel3_Nombre"))
            _Cols.Nivel4_Nombre = CStr(.Item("Orden_Nivel4_Nombre"))
            _Cols.Ubicacion_Referencia = CStr(.Item("Orden_Ubicacion_Referencia"))
            _Cols.Ubicacion_Direccion = CStr(.Item("Orden_Ubicacion_Direccion"))
            _Cols.Ubicacion_Localidad = CStr(.Item("Orden_Ubicacion_Localidad"))
            _Cols.Ubicacion_Num_Localidad = CStr(.Item("Orden_Ubicacion_Num_Localidad"))
            _Cols.Color_Nombre = CStr(.Item("Orden_Color_Nombre"))
            _Cols.Ubicacion_Lado = CStr(.Item("Orden_Ubicacion_Lado"))
            _Cols.Ecommerce = CBool(.Item("Orden_Ecommerce"))         ' Campo Ecommerce para saber el origen de la orden (Express o eCommerce)
            _Cols.Fec_Imprime = CDate(.Item("Orden_Fec_Imprime"))

            _Cols.Identificacion_Id = CStr(.Item("Identificacion_Id"))
            _Cols.Orden_SubDoc_Id = CInt(.Item("SubDoc_Id"))

            _Cols.Eco_Venta_Id = CLng(.Item("Eco_Venta_Id"))
            _Cols.Suc_Id_eCommerce = CInt(.Item("Suc_Id_eCommerce"))

            _Cols.Tipo_Entrega = CStr(.Item("Orden_Tipo_Entrega"))
            _Cols.Tarjeta_Valida = CBool(.Item("Venta_Tarjeta_Valida"))

            ' These columns exist only when the query that filled _Data selected them. Otherwise
            ' the field is left empty.
            _Cols.Repartidor_Nombre = If(_Data.Tables(0).Columns.Contains("Repartidor_Nombre"), CStr(.Item("Repartidor_Nombre")), "")
            _Cols.Suc_NombreFact = If(_Data.Tables(0).Columns.Contains("Suc_NombreFact"), CStr(.Item("Suc_NombreFact")), "")

            ' The column Estatus_Nombre lands in EstatusNombre, without the underscore, unlike the
            ' two fields above.
            _Cols.EstatusNombre = If(_Data.Tables(0).Columns.Contains("Estatus_Nombre"), CStr(.Item("Estatus_Nombre")), "")
        End With
    End Sub

End Class
