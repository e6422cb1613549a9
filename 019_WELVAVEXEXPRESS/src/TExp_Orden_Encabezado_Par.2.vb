' Loads one order header, picked by the company, CC and order keys already set in _Cols, and fills
' _Cols with its columns plus derived timing values. ListKey builds a single TQuery over
' Exp_Orden_Encabezado_Par with five joined tables: branch, delivery person, status, per-order
' time analysis and location. It then reads the company's status timing thresholds through TTiempo
' and turns every stored duration into a TimeSpan. The caller must set the three key fields before
' calling. They are read back from the row after _Cols is reset, and on True all other fields come
' from this row. On False the reason is left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros

Imports WELVAVEX.MENSAJES

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable


    ''' <summary>
    ''' Returns True only when the query opens and finds at least one row. Every failure inside the
    ''' Try, including the timing lookups below, ends in the Catch and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            ' The query runs on the current transaction's connection, so it sees that
            ' transaction's uncommitted changes.
            Dim Q As New TQuery(_Transaccion.Conexion)
            ' Left join on the billing branch (Orden_Suc_Factura matched to Suc_Id), so orders
            ' without a matching branch still come back and get "ND" as their name further down.
            Dim J0 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            J0.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            J0.Where(New TField("A", "Orden_Suc_Factura"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' Left join on the three delivery person keys; an order with no assigned person still
            ' returns a row.
            Dim J1 As New TJoin(TTipoJoin.Left, "Exp_Repartidor", "R", True)
            J1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("R", "Emp_Id"))
            J1.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("R", "CC_Id"))
            J1.Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("R", "Repartidor_Id"))

            ' Inner join: an order whose Estatus_id has no row in Exp_Estatus for its company
            ' yields no result, and ListKey reports "No hay datos".
            Dim J2 As New TJoin(TTipoJoin.Inner, "Exp_Estatus", "ES", True)
            J2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            J2.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))

            ' Inner join on all four order keys, with the analysis table's branch taken from
            ' Orden_Suc_Factura. Together with the "Totales" filter below, the order must have a
            ' totals row here, or nothing is returned.
            Dim J3 As New TJoin(TTipoJoin.Inner, "Exp_Analisis_Tiempos_Por_Orden_PAR", "AT", True)
            J3.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("AT", "Emp_Id"))
            J3.Where(New TField("A", "Orden_Suc_Factura"), OperadoresFiltros.Igual, New TField("AT", "Suc_Id"))
            J3.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("AT", "CC_id"))
            J3.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("AT", "Orden_Id"))

            ' Left join on the location; when it is missing, latitude and longitude fall back to
            ' 0.0.
            Dim J4 As New TJoin(TTipoJoin.Left, "EXP_Ubicacion", "U", True)
            J4.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            J4.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("U", "Ubicacion_Id"))

            ' Every order column selected here is copied into a matching _Cols field inside the
            ' With Row block. A column added here needs a matching assignment there, and one
            ' removed here makes .Item throw for its assignment.
            Q.Selected(New TField("A", "Emp_Id"))
            Q.Selected(New TField("A", "CC_Id"))
            Q.Selected(New TField("A", "Orden_Id"))
            Q.Selected(New TField("A", "Ubicacion_Id"))
            Q.Selected(New TField("A", "Cliente_Id"))
            Q.Selected(New TField("A", "Zona_Id"))
            Q.Selected(New TField("A", "Repartidor_Id"))
            Q.Selected(New TField("A", "Estatus_id"))
            Q.Selected(New TField("A", "Orden_Inicio_Registro"))
            Q.Selected(New TField("A", "Orden_Fin_Registro"))
            Q.Selected(New TField("A", "Orden_Fec_Activar"))
            Q.Selected(New TField("A", "Orden_Fec_Despacho"))
            Q.Selected(New TField("A", "Orden_Fec_Factura"))
            Q.Selected(New TField("A", "Orden_Fec_Ruta"))
            Q.Selected(New TField("A", "Orden_Fec_Borrado"))
            Q.Selected(New TField("A", "Orden_Fec_Terminada"))
            Q.Selected(New TField("A", "Orden_Fec_Pospuesto"))
            Q.Selected(New TField("A", "Orden_Fec_Modificado"))
            Q.Selected(New TField("A", "Orden_Usuario_Registro"))
            Q.Selected(New TField("A", "Orden_Usuario_Borrado"))
            Q.Selected(New TField("A", "Orden_Usuario_Modificado"))
            Q.Selected(New TField("A", "Orden_Total"))
            Q.Selected(New TField("A", "Orden_Num_SubOrdenes"))
            Q.Selected(New TField("A", "Orden_Suc_Factura"))
            Q.Selected(New TField("A", "Orden_Req_Factura"))
            Q.Selected(New TField("A", "MonederoTarj_id"))
            Q.Selected(New TField("A", "Orden_Observaciones"))
            Q.Selected(New TField("A", "Consecutivo_Reparto"))
            Q.Selected(New TField("A", "Orden_Fec_Ruta_Prom"))
            Q.Selected(New TField("A", "CF_Id"))
            Q.Selected(New TField("A", "CF_Tarjeta_Id"))
            Q.Selected(New TField("A", "Orden_Redondeo"))
            Q.Selected(New TField("A", "Orden_Cambio_Efectivo"))
            Q.Selected(New TField("A", "Orden_Descuento_Total"))
            Q.Selected(New TField("A", "Orden_Descuento_Exento"))
            Q.Selected(New TField("A", "Orden_Descuento_Gravado"))
            Q.Selected(New TField("A", "Orden_Porc_Desc_Global"))
            Q.Selected(New TField("A", "Orden_TipoDoc"))
            Q.Selected(New TField("A", "Orden_Cliente"))
            Q.Selected(New TField("A", "Orden_Nota_Encabezado"))
            Q.Selected(New TField("A", "Orden_Nota_Pie"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Nombre"))
            Q.Selected(New TField("A", "Orden_Nivel1_Nombre"))
            Q.Selected(New TField("A", "Orden_Nivel2_Nombre"))
            Q.Selected(New TField("A", "Orden_Nivel3_Nombre"))
            Q.Selected(New TField("A", "Orden_Nivel4_Nombre"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Referencia"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Direccion"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Localidad"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Num_Localidad"))
            Q.Selected(New TField("A", "Orden_Color_Nombre"))
            Q.Selected(New TField("A", "Orden_Ubicacion_Lado"))
            Q.Selected(New TField("A", "Orden_Ecommerce"))
            Q.Selected(New TField("A", "Orden_Fec_Imprime"))
            Q.Selected(New TField("A", "Identificacion_Id"))
            Q.Selected(New TField("A", "SubDoc_Id"))
            Q.Selected(New TField("A", "Eco_Venta_Id"))
            Q.Selected(New TField("A", "Suc_Id_eCommerce"))
            Q.Selected(New TField("A", "Orden_Tipo_Entrega"))
            Q.Selected(New TField("A", "Venta_Tarjeta_Valida"))
            ' Nulls in the settlement columns come back as 0, so the later reads get a number
            ' instead of DBNull.
            Q.Selected(New TIsNull(New TField("A", "Orden_Liquidada"), New TValue(0), "Orden_Liquidada"))
            Q.Selected(New TIsNull(New TField("A", "Orden_Usuario_Liquida"), New TValue(0), "Orden_Usuario_Liquida"))

            ' The Duro_* and Estimado values are read further down as dates and measured against
            ' 1900-01-01 to turn them into durations.
            Q.Selected(New TField("AT", "Duro_Orden"))
            Q.Selected(New TField("AT", "Duro_Despacho"))
            Q.Selected(New TField("AT", "Duro_Factura"))
            Q.Selected(New TField("AT", "Duro_Ruta"))
            Q.Selected(New TField("AT", "Estimado"))

            ' Raw SQL expression aliased Telefono: it takes the 8 characters that follow the first
            ' "Tel:" in the observations. For "Llamar Tel:12345678", "Tel:" starts at position 8,
            ' so SUBSTRING starts at 12 and yields "12345678". Without "Tel:" the result is an
            ' empty string.
            Q.Selected(New TField("", "case  when  charindex('Tel:', A.Orden_Observaciones, 1)  > 0 then  SUBSTRING(A.Orden_Observaciones, charindex('Tel:', A.Orden_Observaciones, 1) + 4 ,8) else ''  end ", "Telefono"))



            With Q
                ' ISNULL defaults fill in the names that the left joins can leave empty.
                ' Estatus_Nombre needs none, because its join is inner.
                .Selected(New TIsNull(New TField("S", "Suc_Nombre"), New TValue("ND"), "Suc_NombreFact"))
                .Selected(New TIsNull(New TField("R", "Repartidor_Nombre"), New TValue("Sin Asignar Repartidor"), "Repartidor_Nombre"))
                .Selected(New TField("ES", "Estatus_Nombre"))

                'Latitud
                .Selected(New TIsNull(New TField("U", "Latitud"), New TValue(0.0), "Latitud"))
                'Longitud
                .Selected(New TIsNull(New TField("U", "Longitud"), New TValue(0.0), "Longitud"))

            End With
            ' The base table A comes first, then the joins in the order J0 to J4, each carrying
            ' the ON conditions set above.
            With Q
                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(J0)
                .From(J1)
                .From(J2)
                .From(J3)
                .From(J4)

                ' The key filter uses whatever _Cols holds at call time. Each selected row has to
                ' match all three keys and the "Totales" analysis row.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Orden_Id))

                .Where(New TField("AT", "Estatus"), OperadoresFiltros.Igual, New TValue("Totales"))

                ' Open runs the query; on failure control skips to the error logging after this
                ' If, with the reason in .MSG_Error.
                If .Open Then

                    If Q.RowCount > 0 Then

                        ' Only the first row is used, even if the joins multiply rows.
                        Dim Row = Q.Data.Rows(0)
                        ' Reference date: each stored duration is a date whose offset from
                        ' 1900-01-01 is the elapsed time. For example, 1900-01-01 00:15:30 minus
                        ' this gives 930 seconds, so a TimeSpan of 15 minutes 30 seconds.
                        Dim Fec_Ini_2 = New DateTime(1900, 1, 1)

                        ' Local time on the machine running this code, used as the end of the
                        ' elapsed time count.
                        Dim Fec_Act = Now()

                        ' Thresholds are per company, so only Emp_Id is set before asking for
                        ' them.
                        Dim t As New TTiempo(_Transaccion.Conexion)
                        t.Col.Emp_id = _Cols.Emp_Id
                        'Primero obtenemos los datos de tiempo de esta orden
                        Dim Tiempos = t.Obtener_Tiempos_Por_Empresa()

                        ' Each status code O, D, F and R must have a timing record. First throws
                        ' when one is missing, which lands in the Catch and returns False.
                        Dim Tiempo_Cambio_Despacho = Tiempos.Where(Function(p As TRegTiempo) p.Estatus_Id = "O").First()
                        Dim Tiempo_Despacho = Tiempos.Where(Function(p As TRegTiempo) p.Estatus_Id = "D").First()
                        Dim Tiempo_Cambio_Facturar = Tiempos.Where(Function(p As TRegTiempo) p.Estatus_Id = "F").First()
                        Dim Tiempo_Cambio_Ruta = Tiempos.Where(Function(p As TRegTiempo) p.Estatus_Id = "R").First()

                        ' Placeholders only; each is overwritten in the block below before it is
                        ' read.
                        Dim Tiempo_Cambio_Despac_mayor = New TimeSpan() 'Linea
                        Dim Tiempo_Cambio_Despac_menor = New TimeSpan() 'Semaforo mayor - amarillo -> menor
                        Dim Tiempo_Cambio_Factura1 = New TimeSpan()
                        Dim Tiempo_Cambio_Factura2 = New TimeSpan()
                        Dim Tiempo_Cambio_Orden1 = New TimeSpan()
                        Dim Tiempo_Cambio_Orden2 = New TimeSpan()
                        Dim Tiempo_Despacho1 = New TimeSpan()
                        Dim Tiempo_Factura1 = New TimeSpan()
                        Dim Tiempo_Orden1 = New TimeSpan()
                        Dim Tiempo_Ruta1 = New TimeSpan()
                        Dim Tiempo_Cambio_Ruta1 = New TimeSpan()
                        Dim Tiempo_Cambio_Ruta2 = New TimeSpan()

                        ' Cambio and Maximo hold two thresholds per status, converted the same way
                        ' as the durations. Note the pairing: "D" feeds the despacho values, "F"
                        ' factura, "O" orden and "R" ruta.
                        Tiempo_Cambio_Despac_mayor = TimeSpan.FromSeconds((Tiempo_Despacho.Cambio - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Despac_menor = TimeSpan.FromSeconds((Tiempo_Despacho.Maximo - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Factura1 = TimeSpan.FromSeconds((Tiempo_Cambio_Facturar.Cambio - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Factura2 = TimeSpan.FromSeconds((Tiempo_Cambio_Facturar.Maximo - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Orden1 = TimeSpan.FromSeconds((Tiempo_Cambio_Despacho.Cambio - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Orden2 = TimeSpan.FromSeconds((Tiempo_Cambio_Despacho.Maximo - Fec_Ini_2).TotalSeconds)
                        ' CDate throws on a null Duro_* or Estimado value, which also ends in the
                        ' Catch.
                        Tiempo_Despacho1 = TimeSpan.FromSeconds((CDate(Row("Duro_Despacho")) - Fec_Ini_2).TotalSeconds)
                        Tiempo_Factura1 = TimeSpan.FromSeconds((CDate(Row("Duro_Factura")) - Fec_Ini_2).TotalSeconds)
                        Tiempo_Orden1 = TimeSpan.FromSeconds((CDate(Row("Duro_Orden")) - Fec_Ini_2).TotalSeconds)
                        Tiempo_Ruta1 = TimeSpan.FromSeconds((CDate(Row("Duro_Ruta")) - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Ruta1 = TimeSpan.FromSeconds((Tiempo_Cambio_Ruta.Cambio - Fec_Ini_2).TotalSeconds)
                        Tiempo_Cambio_Ruta2 = TimeSpan.FromSeconds((Tiempo_Cambio_Ruta.Maximo - Fec_Ini_2).TotalSeconds)


                        ' DateDiff subtracts the activation date from Fec_Act, so an order
                        ' activated 10 minutes ago gives 600. CDate throws on a null activation
                        ' date.
                        Dim Tiempo_Trancurrido As Double = DateDiff(DateInterval.Second, CDate(Row("Orden_Fec_Activar")), Fec_Act)

                        'Registro


                        _Cols.Initialize()

                        ' _Cols was just reset, so every field not assigned below keeps its
                        ' initialized value.
                        With Row

                            ' Direct .Item assignments carry DBNull through to _Cols fields as VB
                            ' conversion allows. Only the columns wrapped in TIsNull are
                            ' guaranteed non-null.
                            _Cols.Emp_Id = .Item("Emp_Id")
                            _Cols.CC_Id = .Item("CC_Id")
                            _Cols.Orden_Id = .Item("Orden_Id")
                            _Cols.Ubicacion_Id = .Item("Ubicacion_Id")
                            _Cols.Cliente_Id = .Item("Cliente_Id")
                            _Cols.Zona_Id = .Item("Zona_Id")
                            _Cols.Repartidor_Id = .Item("Repartidor_Id")
                            _Cols.Estatus_id = .Item("Estatus_id")
                            _Cols.Inicio_Registro = .Item("Orden_Inicio_Registro")
                            _Cols.Fin_Registro = .Item("Orden_Fin_Registro")
                            _Cols.Fec_Activar = .Item("Orden_Fec_Activar")
                            _Cols.Fec_Despacho = .Item("Orden_Fec_Despacho")
                            _Cols.Fec_Factura = .Item("Orden_Fec_Factura")
                            _Cols.Fec_Ruta = .Item("Orden_Fec_Ruta")
                            _Cols.Fec_Borrado = .Item("Orden_Fec_Borrado")
                            _Cols.Fec_Terminada = .Item("Orden_Fec_Terminada")
                            _Cols.Fec_Pospuesto = .Item("Orden_Fec_Pospuesto")
                            _Cols.Fec_Modificado = .Item("Orden_Fec_Modificado")
                            _Cols.Usuario_Registro = .Item("Orden_Usuario_Registro")
                            _Cols.Usuario_Borrado = .Item("Orden_Usuario_Borrado")
                            _Cols.Usuario_Modificado = .Item("Orden_Usuario_Modificado")
                            _Cols.Total = .Item("Orden_Total")
                            _Cols.Num_SubOrdenes = .Item("Orden_Num_SubOrdenes")
                            _Cols.Suc_Factura = .Item("Orden_Suc_Factura")
                            _Cols.Req_Factura = .Item("Orden_Req_Factura")
                            _Cols.MonederoTarj_id = .Item("MonederoTarj_id")
                            _Cols.Observaciones = .Item("Orden_Observaciones")
                            _Cols.Reparto = .Item("Consecutivo_Reparto")
                            _Cols.Fec_Ruta_Prom = .Item("Orden_Fec_Ruta_Prom")
                            _Cols.CF_Id = .Item("CF_Id")
                            _Cols.CF_Tarjeta_Id = .Item("CF_Tarjeta_Id")
                            _Cols.Redondeo = .Item("Orden_Redondeo")
                            _Cols.Cambio_Efectivo = .Item("Orden_Cambio_Efectivo")
                            _Cols.Descuento_Total = .Item("Orden_Descuento_Total")
                            _Cols.Descuento_Exento = .Item("Orden_Descuento_Exento")
                            _Cols.Descuento_Gravado = .Item("Orden_Descuento_Gravado")
                            _Cols.Porc_Desc_Global = .Item("Orden_Porc_Desc_Global")
                            _Cols.TipoDoc = .Item("Orden_TipoDoc")
                            _Cols.Cliente = .Item("Orden_Cliente")
                            _Cols.Nota_Encabezado = .Item("Orden_Nota_Encabezado")
                            _Cols.Nota_Pie = .Item("Orden_Nota_Pie")
                            _Cols.Ubicacion_Nombre = .Item("Orden_Ubicacion_Nombre")
                            _Cols.Nivel1_Nombre = .Item("Orden_Nivel1_Nombre")
                            _Cols.Nivel2_Nombre = .Item("Orden_Nivel2_Nombre")
                            _Cols.Nivel3_Nombre = .Item("Orden_Nivel3_Nombre")
                            _Cols.Nivel4_Nombre = .Item("Orden_Nivel4_Nombre")
                            _Cols.Ubicacion_Referencia = .Item("Orden_Ubicacion_Referencia")
                            _Cols.Ubicacion_Direccion = .Item("Orden_Ubicacion_Direccion")
                            _Cols.Ubicacion_Localidad = .Item("Orden_Ubicacion_Localidad")
                            _Cols.Ubicacion_Num_Localidad = .Item("Orden_Ubicacion_Num_Localidad")
                            _Cols.Color_Nombre = .Item("Orden_Color_Nombre")
                            _Cols.Ubicacion_Lado = .Item("Orden_Ubicacion_Lado")
                            _Cols.Ecommerce = .Item("Orden_Ecommerce")
                            _Cols.Fec_Imprime = .Item("Orden_Fec_Imprime")
                            _Cols.Identificacion_Id = .Item("Identificacion_Id")
                            _Cols.Orden_SubDoc_Id = .Item("SubDoc_Id")
                            _Cols.Eco_Venta_Id = .Item("Eco_Venta_Id")
                            _Cols.Suc_Id_eCommerce = .Item("Suc_Id_eCommerce")
                            _Cols.Tipo_Entrega = .Item("Orden_Tipo_Entrega")
                            _Cols.Tarjeta_Valida = .Item("Venta_Tarjeta_Valida")
                            ' IIf evaluates both branches, so .Item is read even when the column
                            ' test fails. The columns are always selected above, so the row value
                            ' is what is used.
                            _Cols.Repartidor_Nombre = IIf(Q.Data.Rows(0).Table.Columns.Contains("Repartidor_Nombre"), .Item("Repartidor_Nombre"), "")
                            _Cols.Suc_NombreFact = IIf(Q.Data.Rows(0).Table.Columns.Contains("Suc_NombreFact"), .Item("Suc_NombreFact"), "")
                            _Cols.EstatusNombre = IIf(Q.Data.Rows(0).Table.Columns.Contains("Estatus_Nombre"), .Item("Estatus_Nombre"), "")


                            ' Each stage gets three values: the order's actual duration, the
                            ' status's Cambio threshold and its Maximo threshold, in that order.
                            _Cols.Tiempo_Despacho = Tiempo_Despacho1
                            _Cols.Tiempo_Cambio_Despacho = Tiempo_Cambio_Despac_mayor
                            _Cols.Tiempo_Maximo_Despacho = Tiempo_Cambio_Despac_menor

                            _Cols.Tiempo_Factura = Tiempo_Factura1
                            _Cols.Tiempo_Cambio_Factura = Tiempo_Cambio_Factura1
                            _Cols.Tiempo_Maximo_Factura = Tiempo_Cambio_Factura2

                            _Cols.Tiempo_Orden = Tiempo_Orden1
                            _Cols.Tiempo_Cambio_Orden = Tiempo_Cambio_Orden1
                            _Cols.Tiempo_Maximo_Orden = Tiempo_Cambio_Orden2
                            _Cols.Tiempo_Ruta = Tiempo_Ruta1
                            _Cols.Tiempo_Cambio_Ruta = Tiempo_Cambio_Ruta1
                            _Cols.Tiempo_Maximo_Ruta = Tiempo_Cambio_Ruta2

                            ' Total delay is the sum of the four stage durations. For example, 5 +
                            ' 3 + 2 + 10 minutes gives 20 minutes.
                            _Cols.Tiempo_Retraso = Tiempo_Orden1 + Tiempo_Despacho1 + Tiempo_Factura1 + Tiempo_Ruta1

                            ' Estimated time comes from the analysis totals row, converted against
                            ' the same 1900-01-01 reference.
                            _Cols.Tiempo_Estimado = TimeSpan.FromSeconds((CDate(Row("Estimado")) - Fec_Ini_2).TotalSeconds)
                            ' Seconds since activation, computed before _Cols was reset, kept as a
                            ' Double.
                            _Cols.Tipo_Trancurrido = Tiempo_Trancurrido
                            ' These are 0.0 when the order has no matching location row.
                            _Cols.Latitud = .Item("Latitud")
                            _Cols.Longitud = .Item("Longitud")
                            ' Empty string when the observations contain no "Tel:" marker.
                            _Cols.Telefono = .Item("Telefono")
                            ' Falls back to 0 like the query's ISNULL default, so both paths agree
                            ' on an unsettled order.
                            _Cols.Liquidada = IIf(Q.Data.Rows(0).Table.Columns.Contains("Orden_Liquidada"), .Item("Orden_Liquidada"), 0)
                            _Cols.Usuario_Liquida = IIf(Q.Data.Rows(0).Table.Columns.Contains("Orden_Usuario_Liquida"), .Item("Orden_Usuario_Liquida"), 0)


                        End With

                        ' Success leaves _Eof and _MsgError untouched by this method.
                        Return True
                    End If

                    ' Query ran but matched nothing: marks end of data and clears _Cols, so stale
                    ' values from an earlier load are not left behind.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If

                ' Open failed: the query's own error text is logged under this method's name and
                ' exposed through _MsgError. _Cols is not reset on this path.
                Metodos.Save_Msg(Me, .MSG_Error, "ListKey")
                _MsgError = .MSG_Error
                Return False

            End With

        Catch ex As Exception
            ' Any exception, including failed conversions and missing timing records, is logged
            ' and returned as False. _Cols may then be partly filled.
            Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try

    End Function


End Class
