' Serves automatic delivery-person assignment for express orders. AR_ListEco lists the current
' company and call center's unsettled express orders (Orden_Tipo_Entrega 'EX') as anonymous
' objects. It joins each order header to its suborders, location, status catalog and
' local-currency row. Asignar_Repartidores_Obtener_Configuraciones reads a branch's coordinates
' and the per-delivery-person amount. AR_Asignar_Ordenes_Repartidor writes one delivery-person id
' onto a set of orders. Every method runs on _Transaccion.Conexion, and on failure each one logs
' through Metodos.Save_Msg, sets _MsgError and returns Nothing or False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.MENSAJES

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable

    ''' <summary>
    ''' Obtiene todos los Ecommerce
    ''' </summary>
    Public Function AR_ListEco(ByVal pSucursal As Integer, ByVal pEstados_Orden As String, ByVal pFecha As DateTime) As List(Of Object)

        ' mRet stays Nothing on every path except a successful query with rows, so callers need
        ' _Eof or _MsgError to know why they got Nothing.
        Dim mRet As List(Of Object) = Nothing

        Try

            ' Inner join on company, call center and order id. Orders without a suborder are
            ' dropped, and an order yields one row per suborder that passes the branch and status
            ' filters below, so the same order can appear more than once.
            Dim SubOrdenes As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "B", True)
            SubOrdenes.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("B", "Emp_Id"))
            SubOrdenes.Where(New TField("A", "CC_ID"), OperadoresFiltros.igual, New TField("B", "CC_ID"))
            SubOrdenes.Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TField("B", "Orden_Id"))

            ' Left join, so orders whose location row is missing are still returned, with U
            ' columns null; Ubicacion_Barrio then comes back as DBNull.
            Dim Ubicacion As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Left, "EXP_Ubicacion", "U", True)
            Ubicacion.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("U", "Emp_Id"))
            Ubicacion.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.igual, New TField("U", "Ubicacion_Id"))

            ' Inner join to the status catalog: an order whose Estatus_id has no catalog row for
            ' its company is left out entirely.
            Dim Estados As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Exp_Estatus", "ES", True)
            Estados.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("ES", "Emp_Id"))
            Estados.Where(New TField("A", "Estatus_id"), OperadoresFiltros.igual, New TField("ES", "Estatus_id"))

            ' Defaults to currency 1 when the company parameter cannot be read or converted to
            ' Integer; either failure lands in the inner Catch, which keeps 1.
            Dim Moneda_Local As Integer = 1
            Dim MiParam As New Welvavex.Parametros.TParametrosEmpresa(_Transaccion.Conexion)
            Try
                Moneda_Local = MiParam.ParametroValor(_Cols.Emp_Id, "Moneda_Local")
            Catch ex As Exception
                Moneda_Local = 1
            End Try
            ' The join conditions tie only C to constants and never to A, so the same
            ' local-currency row is attached to every order; if no such row exists for the
            ' company, the whole result is empty.
            Dim Moneda As New WELVAVEX.AccesoDatos.TJoin(TTipoJoin.Inner, "Moneda", "C", True)
            Moneda.Where(New TField("C", "Moneda_Id"), OperadoresFiltros.igual, New TValue(Moneda_Local))
            Moneda.Where(New TField("C", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))

            Dim mQy As New TQuery(_Transaccion.Conexion)

            mQy.Selected(New TField("A", "Emp_Id"))
            ' Maps Orden_TipoDoc 0 to 'CO' and 1 to 'CR'; any other value yields NULL in
            ' Tipo_Pago.
            mQy.Selected(New TField("", "CASE WHEN A.Orden_TipoDoc = 0 THEN 'CO' WHEN A.Orden_TipoDoc = 1 THEN 'CR' END", "Tipo_Pago"))
            ' Orden_Total is read a second time under this alias so it can feed the Pago property.
            mQy.Selected(New TField("A", "Orden_Total", "Pago_Total_Moneda"))
            mQy.Selected(New TField("A", "CC_Id"))
            mQy.Selected(New TField("A", "Orden_Id"))
            mQy.Selected(New TField("A", "Ubicacion_Id"))
            mQy.Selected(New TField("A", "Cliente_Id"))
            mQy.Selected(New TField("A", "Zona_Id"))
            mQy.Selected(New TField("A", "Repartidor_Id"))
            mQy.Selected(New TField("A", "Estatus_id"))
            mQy.Selected(New TField("A", "Orden_Inicio_Registro"))
            mQy.Selected(New TField("A", "Orden_Fin_Registro"))
            mQy.Selected(New TField("A", "Orden_Fec_Activar"))
            mQy.Selected(New TField("A", "Orden_Fec_Despacho"))
            mQy.Selected(New TField("A", "Orden_Fec_Factura"))
            mQy.Selected(New TField("A", "Orden_Fec_Ruta"))
            mQy.Selected(New TField("A", "Orden_Fec_Borrado"))
            mQy.Selected(New TField("A", "Orden_Fec_Terminada"))
            mQy.Selected(New TField("A", "Orden_Fec_Pospuesto"))
            mQy.Selected(New TField("A", "Orden_Fec_Modificado"))
            mQy.Selected(New TField("A", "Orden_Usuario_Registro"))
            mQy.Selected(New TField("A", "Orden_Usuario_Borrado"))
            mQy.Selected(New TField("A", "Orden_Usuario_Modificado"))
            mQy.Selected(New TField("A", "Orden_Total"))
            mQy.Selected(New TField("A", "Orden_Num_SubOrdenes"))
            mQy.Selected(New TField("A", "Orden_Suc_Factura"))
            mQy.Selected(New TField("A", "Orden_Req_Factura"))
            mQy.Selected(New TField("A", "MonederoTarj_id"))
            mQy.Selected(New TField("A", "Orden_Observaciones"))
            mQy.Selected(New TField("A", "Consecutivo_Reparto"))
            mQy.Selected(New TField("A", "Orden_Fec_Ruta_Prom"))
            mQy.Selected(New TField("A", "CF_Id"))
            mQy.Selected(New TField("A", "CF_Tarjeta_Id"))
            mQy.Selected(New TField("A", "Orden_Redondeo"))
            mQy.Selected(New TField("A", "Orden_Cambio_Efectivo"))
            mQy.Selected(New TField("A", "Orden_Descuento_Total"))
            mQy.Selected(New TField("A", "Orden_Descuento_Exento"))
            mQy.Selected(New TField("A", "Orden_Descuento_Gravado"))
            mQy.Selected(New TField("A", "Orden_Porc_Desc_Global"))
            mQy.Selected(New TField("A", "Orden_TipoDoc"))
            mQy.Selected(New TField("A", "Orden_Cliente"))
            mQy.Selected(New TField("A", "Orden_Nota_Encabezado"))
            mQy.Selected(New TField("A", "Orden_Nota_Pie"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Nombre"))
            mQy.Selected(New TField("A", "Orden_Nivel1_Nombre"))
            mQy.Selected(New TField("A", "Orden_Nivel2_Nombre"))
            mQy.Selected(New TField("A", "Orden_Nivel3_Nombre"))
            mQy.Selected(New TField("A", "Orden_Nivel4_Nombre"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Referencia"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Direccion"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Localidad"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Num_Localidad"))
            mQy.Selected(New TField("A", "Orden_Color_Nombre"))
            mQy.Selected(New TField("A", "Orden_Ubicacion_Lado"))
            mQy.Selected(New TField("A", "Orden_Ecommerce"))
            mQy.Selected(New TField("A", "Orden_Fec_Imprime"))
            mQy.Selected(New TField("A", "Orden_Clase"))
            mQy.Selected(New TField("A", "Eco_Venta_Id"))
            mQy.Selected(New TField("A", "Suc_Id_eCommerce"))
            mQy.Selected(New TField("A", "Orden_Tipo_Entrega"))
            mQy.Selected(New TField("A", "Venta_Tarjeta_Valida"))
            mQy.Selected(New TField("A", "Orden_Peso_Total"))
            mQy.Selected(New TField("A", "Orden_Cubicaje_Total"))
            mQy.Selected(New TField("A", "Tipo_Vehiculo_Descripcion"))
            ' Takes the 8 characters after the first 'Tel:' marker (+4 skips the marker). For
            ' example, in 'Entregar rapido Tel:55551234 x' the marker starts at 17, reading begins
            ' at 21 and gives '55551234'. Without a marker, or with NULL observations, the result
            ' is an empty string, and fewer than 8 remaining characters give a shorter value.
            mQy.Selected(New TField("", "case  when  charindex(" & _
                                             "'" & "Tel:" & "', A" & _
                                             ".Orden_Observaciones, 1)  > 0 then  SUBSTRING(A.Orden_Observaciones, charindex(" & _
                                             "'" & "Tel:" & "', A" & _
                                             ".Orden_Observaciones, 1) + 4 ,8) else ''  end ", "Telefono"))
            mQy.Selected(New TField("ES", "Estatus_Nombre"))
            mQy.Selected(New TField("A", "Repartidor_Id"))
            mQy.Selected(New TField("C", "Codigo_Interfaz"))
            mQy.Selected(New TField("U", "Ubicacion_Barrio"))
            ' A NULL settlement flag is returned as 0, matching how the filter below treats it.
            mQy.Selected(New TIsNull(New TField("A", "Orden_Liquidada"), New TValue(0), "Orden_Liquidada"))

            ' Missing coordinates come back as
            ' 0.0, so callers must treat 0,0 as "no location" rather than a real point.
            mQy.Selected(New TIsNull(New TField("U", "Latitud"), New TValue(0.0), "Latitud"))
            mQy.Selected(New TIsNull(New TField("U", "Longitud"), New TValue(0.0), "Longitud"))

            ' A is the order header; every join above refers to this alias.
            mQy.From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
            mQy.From(SubOrdenes)
            mQy.From(Ubicacion)
            mQy.From(Estados)
            mQy.From(Moneda)

            ' Company and call center come from _Cols rather than from parameters, so those
            ' columns must be filled before calling this method.
            mQy.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            mQy.Where(New TField("A", "CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_Id))
            mQy.Where(New TField("A", "Orden_Tipo_Entrega"), OperadoresFiltros.igual, New TValue("EX"))
            ' NULL counts as not settled, so only orders explicitly flagged 1 are excluded.
            mQy.Where(New TField("", "ISNULL(A.Orden_Liquidada, 0)"), OperadoresFiltros.diferente, New TValue(1))

            ' A branch of 0 or less skips the branch filter and returns orders from every branch.
            If pSucursal > 0 Then mQy.Where(New TField("B", "Suc_ID"), OperadoresFiltros.igual, New TValue(pSucursal))
            ' The status filter applies to the suborder status (B), not the order's own
            ' Estatus_id, which is what the result reports; pEstados_Orden is passed through
            ' TConjunto as the IN set.
            mQy.Where(New TField("B", "Estatus_Id"), OperadoresFiltros.En, New TConjunto(pEstados_Orden))
            ' Oldest activation date first.
            mQy.OrdenBy("A", "Orden_Fec_Activar", TipoOrden.Ascendente)

            ' Open returning False means the query failed; a successful query with zero rows is
            ' handled separately below.
            If mQy.Open Then 'Situación tipica, en la que la consulta trajo registros.....
                If mQy.RowCount > 0 Then 'Se realiza la transferencia de datos, a traves de un arreglo genérico.....
                    mRet = New List(Of Object)
                    For Each Reg As DataRow In mQy.Data.Rows
                        ' Callers receive anonymous objects typed as Object, so renaming a
                        ' property here changes what late-bound callers read. Apoyo is "NO" when
                        ' the invoicing branch equals pSucursal and "DA" otherwise; with pSucursal
                        ' 0, every order with a nonzero Orden_Suc_Factura gets "DA".
                        mRet.Add(New With {
                              .Orden_Id = Reg("Orden_Id"),
                              .Ubicacion_Barrio = Reg("Ubicacion_Barrio"),
                              .Pago = Reg("Pago_Total_Moneda"),
                              .Tipo_Pago = Reg("Tipo_Pago"),
                              .Emp_Id = Reg("Emp_Id"),
                       .CC_Id = Reg("CC_Id"),
                       .Ubicacion_Id = Reg("Ubicacion_Id"),
                       .Cliente_Id = Reg("Cliente_Id"),
                              .Codigo_Interfaz = Reg("Codigo_Interfaz"),
                       .Zona_Id = Reg("Zona_Id"),
                       .Repartidor_Id = Reg("Repartidor_Id"),
                       .Estatus_id = Reg("Estatus_id"),
                       .Inicio_Registro = Reg("Orden_Inicio_Registro"),
                       .Fin_Registro = Reg("Orden_Fin_Registro"),
                       .Fec_Activar = Reg("Orden_Fec_Activar"),
                       .Fec_Despacho = Reg("Orden_Fec_Despacho"),
                       .Fec_Factura = Reg("Orden_Fec_Factura"),
                       .Fec_Ruta = Reg("Orden_Fec_Ruta"),
                       .Fec_Borrado = Reg("Orden_Fec_Borrado"),
                       .Fec_Terminada = Reg("Orden_Fec_Terminada"),
                       .Fec_Pospuesto = Reg("Orden_Fec_Pospuesto"),
                       .Fec_Modificado = Reg("Orden_Fec_Modificado"),
                       .Usuario_Registro = Reg("Orden_Usuario_Registro"),
                       .Usuario_Borrado = Reg("Orden_Usuario_Borrado"),
                       .Usuario_Modificado = Reg("Orden_Usuario_Modificado"),
                       .Total = Reg("Orden_Total"),
                       .Num_SubOrdenes = Reg("Orden_Num_SubOrdenes"),
                       .Suc_Factura = Reg("Orden_Suc_Factura"),
                       .Req_Factura = Reg("Orden_Req_Factura"),
                       .MonederoTarj_id = Reg("MonederoTarj_id"),
                       .Observaciones = Reg("Orden_Observaciones"),
                       .Reparto = Reg("Consecutivo_Reparto"),
                       .Fec_Ruta_Prom = Reg("Orden_Fec_Ruta_Prom"),
                       .CF_Id = Reg("CF_Id"),
                       .CF_Tarjeta_Id = Reg("CF_Tarjeta_Id"),
                       .Redondeo = Reg("Orden_Redondeo"),
                       .Cambio_Efectivo = Reg("Orden_Cambio_Efectivo"),
                       .Descuento_Total = Reg("Orden_Descuento_Total"),
                       .Descuento_Exento = Reg("Orden_Descuento_Exento"),
                       .Descuento_Gravado = Reg("Orden_Descuento_Gravado"),
                       .Porc_Desc_Global = Reg("Orden_Porc_Desc_Global"),
                       .TipoDoc = Reg("Orden_TipoDoc"),
                       .Cliente = Reg("Orden_Cliente"),
                       .Nota_Encabezado = Reg("Orden_Nota_Encabezado"),
                       .Nota_Pie = Reg("Orden_Nota_Pie"),
                       .Ubicacion_Nombre = Reg("Orden_Ubicacion_Nombre"),
                       .Nivel1_Nombre = Reg("Orden_Nivel1_Nombre"),
                       .Nivel2_Nombre = Reg("Orden_Nivel2_Nombre"),
                       .Nivel3_Nombre = Reg("Orden_Nivel3_Nombre"),
                       .Nivel4_Nombre = Reg("Orden_Nivel4_Nombre"),
                       .Ubicacion_Referencia = Reg("Orden_Ubicacion_Referencia"),
                       .Ubicacion_Direccion = Reg("Orden_Ubicacion_Direccion"),
                       .Ubicacion_Localidad = Reg("Orden_Ubicacion_Localidad"),
                       .Ubicacion_Num_Localidad = Reg("Orden_Ubicacion_Num_Localidad"),
                       .Color_Nombre = Reg("Orden_Color_Nombre"),
                       .Ubicacion_Lado = Reg("Orden_Ubicacion_Lado"),
                       .Ecommerce = Reg("Orden_Ecommerce"),
                       .Fec_Imprime = Reg("Orden_Fec_Imprime"),
                       .Clase = Reg("Orden_Clase"),
                       .Eco_Venta_Id = Reg("Eco_Venta_Id"),
                       .Suc_Id_eCommerce = Reg("Suc_Id_eCommerce"),
                       .Tipo_Entrega = Reg("Orden_Tipo_Entrega"),
                       .Tarjeta_Valida = Reg("Venta_Tarjeta_Valida"),
                       .Apoyo = IIf(Reg("Orden_Suc_Factura") = pSucursal, "NO", "DA"),
                       .Latitud = Reg("Latitud"),
                       .Longitud = Reg("Longitud"),
                       .PesoTotal = Reg("Orden_Peso_Total"),
                       .CubicajeTotal = Reg("Orden_Cubicaje_Total"),
                       .TipoVehiculo = Reg("Tipo_Vehiculo_Descripcion"),
                        .Telefono = Reg("Telefono"),
                        .EstatusNombre = Reg("Estatus_Nombre"),
                       .Orden_Liquidada = Reg("Orden_Liquidada")})
                    Next
                    ' _Eof = False marks that data was found, and Me.Clear() runs only on this
                    ' success path, after the list is fully built.
                    _Eof = False
                    Me.Clear()
                Else
                    ' An empty result also returns Nothing; only this path sets _Eof to True,
                    ' which tells it apart from the error paths.
                    _Eof = True
                    _MsgError = "No hay datos"
                    mRet = Nothing
                End If

            Else
                ' Query failure: the provider's error is logged under this method's name and kept
                ' in _MsgError.
                Metodos.Save_Msg(Me, mQy.MSG_Error, "AR_ListEco")
                _MsgError = mQy.MSG_Error
                mRet = Nothing
            End If


        Catch ex As Exception
            ' Also catches failures raised while reading rows into the anonymous objects,
            ' discarding any partly built list.
            Metodos.Save_Msg(Me, ex.Message, "AR_ListEco")
            _MsgError = ex.Message
            mRet = Nothing

        End Try

        Return mRet
    End Function

    ''' <summary>
    ''' obtiene los datos de configuracion necesarios previos a la asignacion automatica de repartidores
    ''' </summary>
    Public Function Asignar_Repartidores_Obtener_Configuraciones(ByVal empId As Integer, ByVal sucId As Integer, ByVal callCenterId As Integer) As DataTable
        ' No initial value is needed because every path below assigns mRet.
        Dim mRet As DataTable

        Try

            Dim qy As New TQuery(_Transaccion.Conexion)

            ' Each subquery reads the branch's Latitud or Longitud text value from
            ' Parametro_Sucursal, with the integer arguments concatenated into the SQL. A missing
            ' parameter yields NULL, and more than one matching parameter row makes SQL Server
            ' reject the subquery.
            qy.Selected(New TField("", "(SELECT Parametro_Valor AS 'Latitud' FROM Parametro_Sucursal WHERE Emp_Id = " & empId & " And Suc_Id = " & sucId & " And Parametro_Nombre = 'Latitud') As 'Latitud'"))
            qy.Selected(New TField("", "(SELECT Parametro_Valor AS 'Longitud' FROM Parametro_Sucursal WHERE Emp_Id = " & empId & " And Suc_Id = " & sucId & " And Parametro_Nombre = 'Longitud') As 'Longitud'"))
            ' The result has one row per Exp_Parametros row for the company and call center, and
            ' each row repeats the same branch coordinates.
            qy.Selected(New TField("P", "Monto_x_repartidor"))

            qy.From(New TFrom("Exp_Parametros", "P", True))
            ' Columns are unqualified here, so they resolve against the only table in FROM.
            qy.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(empId))
            qy.Where(New TField("CC_Id"), OperadoresFiltros.igual, New TValue(callCenterId))

            ' Unlike AR_ListEco, a successful query with no rows returns an empty DataTable rather
            ' than Nothing.
            If qy.Open Then
                mRet = qy.Data
            Else

                Metodos.Save_Msg(Me, qy.MSG_Error, "Asignar_Repartidores_Obtener_Configuraciones")
                _MsgError = qy.MSG_Error
                mRet = Nothing

            End If

        Catch ex As Exception

            Metodos.Save_Msg(Me, ex.Message, "Asignar_Repartidores_Obtener_Configuraciones")
            _MsgError = ex.Message
            mRet = Nothing

        End Try

        Return mRet

    End Function

    ''' <summary>
    ''' Asigna el repartidor indicado a las ordenes enviadas
    ''' </summary>
    Public Function AR_Asignar_Ordenes_Repartidor(ByVal empId As Integer, ByVal sucursalId As Integer, ByVal callCenterId As Integer, ByVal ordenId As String, ByVal repartidorId As Integer) As Boolean
        ' Boolean starts as False; every path assigns it anyway.
        Dim mRet As Boolean

        Try

            Dim qy As New TUpdate(_Transaccion.Conexion)

            ' Only Repartidor_Id is changed; other order columns are left untouched.
            qy.Table = "Exp_Orden_Encabezado_Par"
            qy.SetValue("Repartidor_Id", New TValue(repartidorId))
            qy.Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(empId))
            qy.Where(New TField("CC_Id"), OperadoresFiltros.igual, New TValue(callCenterId))
            ' Every order id in the set that belongs to this company and call center gets the same
            ' delivery person, and ids with no matching order are simply not updated.
            qy.Where(New TField("Orden_Id"), OperadoresFiltros.En, New TConjunto(ordenId))

            ' mRet reflects only whether Execute reported success; the number of rows updated is
            ' not checked.
            If qy.Execute Then

                mRet = True

            Else

                Metodos.Save_Msg(Me, qy.MSG_Error, "AR_Asignar_Ordenes_Repartidor")
                _MsgError = qy.MSG_Error
                mRet = False

            End If

        Catch ex As Exception

            ' This handler logs under ex.Source rather than the method name used by the other
            ' handlers in this class.
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            mRet = False

        End Try

        Return mRet

    End Function

End Class
