' Lists order headers for the company and cost center held in _Cols. It builds a query on the
' transaction's connection that joins the header to its suborders, locations and statuses, and
' filters by branch, activation date and suborder status. Each result row is mapped into a
' TRegExp_Orden_Encabezado_Par. When there are no rows, the query fails or an exception is thrown,
' the method returns Nothing and puts the reason in _MsgError, so callers must test for Nothing
' rather than for an empty list.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros

Partial Public Class TExp_Orden_Encabezado_Par
    Inherits TManagerTable


    ''' <summary>
    ''' A pSucursal of zero or less skips the branch filter. A pFecha later than today selects only
    ''' orders activated on that exact day; today or an earlier date selects orders activated
    ''' strictly before that day. pEstados_Orden is matched against the suborder status, not the
    ''' header status.
    ''' </summary>
    Public Function ListEco(ByVal pSucursal As Integer, ByVal pEstados_Orden As String, ByVal pFecha As Date) As List(Of TRegExp_Orden_Encabezado_Par)
        ' Starts as Nothing so that every path that does not reach the mapping loop returns
        ' Nothing.
        Dim nList As List(Of TRegExp_Orden_Encabezado_Par) = Nothing
        Try
            ' Inner join on company, cost center and order id. Orders with no suborder drop out,
            ' and an order with several matching suborders yields one row per suborder. The branch
            ' and status filters below test these B columns.
            Dim nJoinSub As New TJoin(TTipoJoin.Inner, "Exp_Suborden_Encabezado_Par", "B", True)
            nJoinSub.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            nJoinSub.Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TField("B", "CC_ID"))
            nJoinSub.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TField("B", "Orden_Id"))

            ' Left join, so an order whose location row is missing is still listed; its U columns
            ' then come back null.
            Dim nJoinUbi As New TJoin(TTipoJoin.Left, "EXP_Ubicacion", "U", True)
            nJoinUbi.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("U", "Emp_Id"))
            nJoinUbi.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("U", "Ubicacion_Id"))

            ' Inner join on the header's own Estatus_id, so a header whose status has no row in
            ' Exp_Estatus is excluded; Estatus_Nombre describes the header status.
            Dim nJoinEsta As New TJoin(TTipoJoin.Inner, "Exp_Estatus", "ES", True)
            nJoinEsta.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            nJoinEsta.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))


            ' Runs on the connection of the current _Transaccion, so it sees that transaction's
            ' work.
            Dim nQry As New TQuery(_Transaccion.Conexion)
            With nQry
                ' The mapping loop reads columns back by these names, so renaming or dropping a
                ' selected column breaks the matching dr(...) lookup at run time.
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "CC_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "Ubicacion_Id"))
                .Selected(New TField("A", "Cliente_Id"))
                .Selected(New TField("A", "Zona_Id"))
                .Selected(New TField("A", "Repartidor_Id"))
                .Selected(New TField("A", "Estatus_id"))
                .Selected(New TField("A", "Orden_Inicio_Registro"))
                .Selected(New TField("A", "Orden_Fin_Registro"))
                .Selected(New TField("A", "Orden_Fec_Activar"))
                .Selected(New TField("A", "Orden_Fec_Despacho"))
                .Selected(New TField("A", "Orden_Fec_Factura"))
                .Selected(New TField("A", "Orden_Fec_Ruta"))
                .Selected(New TField("A", "Orden_Fec_Borrado"))
                .Selected(New TField("A", "Orden_Fec_Terminada"))
                .Selected(New TField("A", "Orden_Fec_Pospuesto"))
                .Selected(New TField("A", "Orden_Fec_Modificado"))
                .Selected(New TField("A", "Orden_Usuario_Registro"))
                .Selected(New TField("A", "Orden_Usuario_Borrado"))
                .Selected(New TField("A", "Orden_Usuario_Modificado"))
                .Selected(New TField("A", "Orden_Total"))
                .Selected(New TField("A", "Orden_Num_SubOrdenes"))
                .Selected(New TField("A", "Orden_Suc_Factura"))
                .Selected(New TField("A", "Orden_Req_Factura"))
                .Selected(New TField("A", "MonederoTarj_id"))
                .Selected(New TField("A", "Orden_Observaciones"))
                .Selected(New TField("A", "Consecutivo_Reparto"))
                .Selected(New TField("A", "Orden_Fec_Ruta_Prom"))

                .Selected(New TField("A", "CF_Id"))
                .Selected(New TField("A", "CF_Tarjeta_Id"))
                .Selected(New TField("A", "Orden_Redondeo"))
                .Selected(New TField("A", "Orden_Cambio_Efectivo"))

                .Selected(New TField("A", "Orden_Descuento_Total"))
                .Selected(New TField("A", "Orden_Descuento_Exento"))
                .Selected(New TField("A", "Orden_Descuento_Gravado"))
                .Selected(New TField("A", "Orden_Porc_Desc_Global"))

                .Selected(New TField("A", "Orden_TipoDoc"))

                .Selected(New TField("A", "Orden_Cliente"))
                .Selected(New TField("A", "Orden_Nota_Encabezado"))
                .Selected(New TField("A", "Orden_Nota_Pie"))

                .Selected(New TField("A", "Orden_Ubicacion_Nombre"))
                .Selected(New TField("A", "Orden_Nivel1_Nombre"))
                .Selected(New TField("A", "Orden_Nivel2_Nombre"))
                .Selected(New TField("A", "Orden_Nivel3_Nombre"))
                .Selected(New TField("A", "Orden_Nivel4_Nombre"))
                .Selected(New TField("A", "Orden_Ubicacion_Referencia"))
                .Selected(New TField("A", "Orden_Ubicacion_Direccion"))
                .Selected(New TField("A", "Orden_Ubicacion_Localidad"))
                .Selected(New TField("A", "Orden_Ubicacion_Num_Localidad"))
                .Selected(New TField("A", "Orden_Color_Nombre"))
                .Selected(New TField("A", "Orden_Ubicacion_Lado"))

                .Selected(New TField("A", "Orden_Ecommerce"))
                .Selected(New TField("A", "Orden_Fec_Imprime"))
                .Selected(New TField("A", "Orden_Clase"))
                .Selected(New TField("A", "Eco_Venta_Id"))
                .Selected(New TField("A", "Suc_Id_eCommerce"))
                .Selected(New TField("A", "Orden_Tipo_Entrega"))
                .Selected(New TField("A", "Venta_Tarjeta_Valida"))
                .Selected(New TField("A", "Orden_Peso_Total"))
                .Selected(New TField("A", "Orden_Cubicaje_Total"))
                .Selected(New TField("A", "Tipo_Vehiculo_Descripcion"))

                ' Takes the 8 characters that follow the first 'Tel:' in the observations, or an
                ' empty string when the marker is absent. For example, in "Entregar Tel:55512345
                ' x" charindex returns 10, so SUBSTRING starts at 14 and yields "55512345".
                .Selected(New TField("", "case " &
                                     " when  charindex('Tel:', A.Orden_Observaciones, 1)  > 0 " &
                                     "then  SUBSTRING(A.Orden_Observaciones, charindex('Tel:', A.Orden_Observaciones, 1) + 4 ,8) " &
                                     "else ''  " &
                                     "end ", "Telefono"))

                .Selected(New TField("ES", "Estatus_Nombre"))

                .Selected(New TField("U", "Ubicacion_Telefono"))
                .Selected(New TField("U", "Ubicacion_eMail"))

                ' TIsNull turns a missing coordinate, for example from an unmatched left join,
                ' into 0.0, so the mapping receives a number instead of a null.
                nQry.Selected(New TIsNull(New TField("U", "Latitud"), New TValue(0.0#), "Latitud"))

                nQry.Selected(New TIsNull(New TField("U", "Longitud"), New TValue(0.0#), "Longitud"))

                ' The header table is aliased A, and the joins are appended after it in the order
                ' they were built.
                .From(New TFrom("Exp_Orden_Encabezado_Par", "A", True))
                .From(nJoinSub)
                .From(nJoinUbi)
                .From(nJoinEsta)
                'Emisor
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(_Cols.CC_Id))

                ' Filters on the suborder's branch (B.Suc_ID), not on the header's invoicing
                ' branch.
                If pSucursal > 0 Then
                    .Where(New TField("B", "Suc_ID"), OperadoresFiltros.Igual, New TValue(pSucursal))
                End If

                ' Both sides are zero-padded "yyyy/MM/dd" strings, so string order matches date
                ' order. Passing tomorrow takes the equality branch; passing today takes the
                ' less-than branch.
                If pFecha.Date.ToString("yyyy/MM/dd") > Now.Date.ToString("yyyy/MM/dd") Then
                    ' The column is converted to yyyyMMdd text and compared with pFecha in the
                    ' same format, so the time of day is ignored.
                    nQry.Where(New TDateTOString(New TField("A", "Orden_Fec_Activar"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(pFecha.ToString("yyyyMMdd")))
                Else
                    ' Strictly less than, so orders activated on pFecha's own day are not included
                    ' in this branch.
                    nQry.Where(New TDateTOString(New TField("A", "Orden_Fec_Activar"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Menor, New TValue(pFecha.ToString("yyyyMMdd")))
                End If
                ' Suborder status compared with the set built from pEstados_Orden, using the
                ' Parecido operator.
                .Where(New TField("B", "Estatus_Id"), OperadoresFiltros.Parecido, New TConjunto(pEstados_Orden))

                ' Oldest activation date first.
                .OrdenBy("A", "Orden_Fec_Activar", TipoOrden.Ascendente)
            End With
            ' Open returning False means the query failed; its message is in MSG_Error. A
            ' successful query with zero rows is handled separately below.
            If nQry.Open Then
                If nQry.RowCount > 0 Then
                    nList = New List(Of TRegExp_Orden_Encabezado_Par)()
                    For Each dr As DataRow In nQry.Data.Rows
                        ' Cliente takes Orden_Cliente when the e-commerce flag is True and the
                        ' location name otherwise. Apoyo is "NO" when the invoicing branch equals
                        ' pSucursal and "DA" otherwise, so with pSucursal = 0 a row gets "NO" only
                        ' if Orden_Suc_Factura is 0. Telefono and Correo come from the location
                        ' row.
                        nList.Add(New TRegExp_Orden_Encabezado_Par With {
                                  .Emp_Id = dr("Emp_Id"),
                                  .CC_Id = dr("CC_Id"),
                                  .Orden_Id = dr("Orden_Id"),
                                  .Ubicacion_Id = dr("Ubicacion_Id"),
                                  .Cliente_Id = dr("Cliente_Id"),
                                  .Zona_Id = dr("Zona_Id"),
                                  .Repartidor_Id = dr("Repartidor_Id"),
                                  .Estatus_id = dr("Estatus_id"),
                                  .Inicio_Registro = dr("Orden_Inicio_Registro"),
                                  .Fin_Registro = dr("Orden_Fin_Registro"),
                                  .Fec_Activar = dr("Orden_Fec_Activar"),
                                  .Fec_Despacho = dr("Orden_Fec_Despacho"),
                                  .Fec_Factura = dr("Orden_Fec_Factura"),
                                  .Fec_Ruta = dr("Orden_Fec_Ruta"),
                                  .Fec_Borrado = dr("Orden_Fec_Borrado"),
                                  .Fec_Terminada = dr("Orden_Fec_Terminada"),
                                  .Fec_Pospuesto = dr("Orden_Fec_Pospuesto"),
                                  .Fec_Modificado = dr("Orden_Fec_Modificado"),
                                  .Usuario_Registro = dr("Orden_Usuario_Registro"),
                                  .Usuario_Borrado = dr("Orden_Usuario_Borrado"),
                                  .Usuario_Modificado = dr("Orden_Usuario_Modificado"),
                                  .Total = dr("Orden_Total"),
                                  .Num_SubOrdenes = dr("Orden_Num_SubOrdenes"),
                                  .Suc_Factura = dr("Orden_Suc_Factura"),
                                  .Req_Factura = dr("Orden_Req_Factura"),
                                  .MonederoTarj_id = dr("MonederoTarj_id"),
                                  .Observaciones = dr("Orden_Observaciones"),
                                  .Reparto = dr("Consecutivo_Reparto"),
                                  .Fec_Ruta_Prom = dr("Orden_Fec_Ruta_Prom"),
                                  .CF_Id = dr("CF_Id"),
                                  .CF_Tarjeta_Id = dr("CF_Tarjeta_Id"),
                                  .Redondeo = dr("Orden_Redondeo"),
                                  .Cambio_Efectivo = dr("Orden_Cambio_Efectivo"),
                                  .Descuento_Total = dr("Orden_Descuento_Total"),
                                  .Descuento_Exento = dr("Orden_Descuento_Exento"),
                                  .Descuento_Gravado = dr("Orden_Descuento_Gravado"),
                                    .Porc_Desc_Global = dr("Orden_Porc_Desc_Global"),
                                      .TipoDoc = dr("Orden_TipoDoc"),
                                    .Cliente = IIf(dr("Orden_Ecommerce") = True, dr("Orden_Cliente"), dr("Orden_Ubicacion_Nombre")),
                                    .Nota_Encabezado = dr("Orden_Nota_Encabezado"),
                                    .Nota_Pie = dr("Orden_Nota_Pie"),
                                    .Ubicacion_Nombre = dr("Orden_Ubicacion_Nombre"),
                                    .Nivel1_Nombre = dr("Orden_Nivel1_Nombre"),
                                    .Nivel2_Nombre = dr("Orden_Nivel2_Nombre"),
                                    .Nivel3_Nombre = dr("Orden_Nivel3_Nombre"),
                                    .Nivel4_Nombre = dr("Orden_Nivel4_Nombre"),
                                    .Ubicacion_Referencia = dr("Orden_Ubicacion_Referencia"),
                                    .Ubicacion_Direccion = dr("Orden_Ubicacion_Direccion"),
                                    .Ubicacion_Localidad = dr("Orden_Ubicacion_Localidad"),
                                    .Ubicacion_Num_Localidad = dr("Orden_Ubicacion_Num_Localidad"),
                                    .Color_Nombre = dr("Orden_Color_Nombre"),
                                    .Ubicacion_Lado = dr("Orden_Ubicacion_Lado"),
                                    .Ecommerce = dr("Orden_Ecommerce"),
                                    .Fec_Imprime = dr("Orden_Fec_Imprime"),
                                    .Clase = dr("Orden_Clase"),
                                    .Eco_Venta_Id = dr("Eco_Venta_Id"),
                                    .Suc_Id_eCommerce = dr("Suc_Id_eCommerce"),
                                    .Tipo_Entrega = dr("Orden_Tipo_Entrega"),
                                    .Tarjeta_Valida = dr("Venta_Tarjeta_Valida"),
                                    .Apoyo = IIf(dr("Orden_Suc_Factura") = pSucursal, "NO", "DA"),
                                    .Latitud = dr("Latitud"),
                                    .Longitud = dr("Longitud"),
                                    .PesoTotal = dr("Orden_Peso_Total"),
                                    .CubicajeTotal = dr("Orden_Cubicaje_Total"),
                                    .TipoVehiculo = dr("Tipo_Vehiculo_Descripcion"),
                                    .Telefono = dr("Ubicacion_Telefono"),
                                    .EstatusNombre = dr("Estatus_Nombre"),
                                    .Correo = dr("Ubicacion_eMail")
                              })
                    Next
                    ' _Eof is set only on the two outcomes of a successful query. Me.Clear runs
                    ' only after the list is fully built.
                    _Eof = False
                    Me.Clear()
                Else
                    ' An empty result is reported through _Eof and a message, and the method
                    ' returns Nothing rather than an empty list.
                    _Eof = True
                    _MsgError = "No hay datos"
                    nList = Nothing
                End If
            Else
                ' Logs the query error under this method's name before storing it. _Eof keeps
                ' whatever value it had before the call.
                MENSAJES.Metodos.Save_Msg(Me, nQry.MSG_Error, "ListEco")
                _MsgError = nQry.MSG_Error
                nList = Nothing
            End If
        Catch ex As Exception
            ' Any exception raised while building, running or mapping the query is logged and
            ' stored the same way, and any rows already added are discarded.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListEco")
            _MsgError = ex.Message()
            nList = Nothing
        End Try

        ' Returns a non-empty list, or Nothing in every other case.
        Return nList
    End Function


End Class
