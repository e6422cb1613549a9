' Loads query results into the inherited _Data dataset for two lookups: invoices and tickets that
' can take a return, and the orders of one delivery person. Each method builds its SQL through the
' TQuery/TJoin/TUnion builders on the current transaction's connection, then calls Open. On
' success it sets _Eof from the row count, calls Clear, adds the result table to _Data and empties
' _MsgError. Failures are logged with WELVAVEX.MENSAJES.Save_Msg, copied into _MsgError and
' reported as False, so callers must check the Boolean before reading data.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Unions matching rows from Factura_Encabezado and Ticket_Encabezado for one company, branch,
    ''' document type and subdocument, filtered by a single id or a single day. Returns True when
    ''' the union opens, except when the first row has TipoDoc_Id 2. In that case the result depends
    ''' on a TApartadoEncabezado search, and the method returns before _MsgError is cleared and
    ''' before _Cols.Initialize is called.
    ''' </summary>
    Public Function List_Fact_For_Devolucion(ByVal Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try


            ' One join object is shared by both halves of the union. The Devolucion_Id > 0 test
            ' sits in the join condition rather than in the WHERE, so documents with no qualifying
            ' return row still come back, with C's columns null.
            Dim join As New TJoin(TTipoJoin.Left, "Factura_Devolucion", "C", True)
            Dim devolucion_saldo As TIsNull
            Dim union As TUnion
            ' Falls back to the document total when no return row matched. An invoice of 100 with
            ' no return shows Devolucion_Saldo 100; with a return row holding 40, it shows 40.
            devolucion_saldo = New TIsNull(New TField("C", "Devolucion_Saldo"), New TField("A", "Factura_Total"), "Devolucion_Saldo")
            join.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            join.Where(New TField("C", "TipoDoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
            join.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            join.Where(New TField("C", "Caja_Id"), OperadoresFiltros.Igual, New TField("A", "Caja_Id"))
            join.Where(New TField("C", "Devolucion_Id"), OperadoresFiltros.Mayor, New TValue(0))
            join.Where(New TField("C", "Factura_Id"), OperadoresFiltros.Igual, New TField("A", "Factura_Id"))


            ' Both queries and the union run on the same transaction connection, so they see that
            ' transaction's uncommitted rows.
            Dim SQLAux, SQLAux2 As TQuery
            SQLAux = New TQuery(Me._Transaccion.Conexion)
            SQLAux2 = New TQuery(Me._Transaccion.Conexion)
            union = New TUnion(Me._Transaccion.Conexion)


            ' This column list is repeated in SQLAux2 with the same columns in the same order,
            ' which SQL UNION needs. Adding or moving a column in one list without the other
            ' breaks the union.
            SQLAux.Selected(New TField("S", "Suc_Id", "Sucursal"))
            SQLAux.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            SQLAux.Selected(New TField("A", "TipoDoc_id"))
            SQLAux.Selected(New TField("A", "Caja_Id", "Caja"))
            SQLAux.Selected(New TField("A", "Factura_Id", "Factura"))
            SQLAux.Selected(New TField("A", "Factura_Numero", "FNumero"))
            SQLAux.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            SQLAux.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            SQLAux.Selected(New TField("A", "CF_Tarjeta_Id"))
            SQLAux.Selected(New TField("A", "Factura_Total", "Monto"))
            SQLAux.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            SQLAux.Selected(New TField("A", "Cliente_Id"))
            SQLAux.Selected(New TField("A", "Usuario_Id"))
            SQLAux.Selected(New TField("A", "Vendedor_Id"))
            SQLAux.Selected(New TField("A", "PreFactura_id"))
            SQLAux.Selected(devolucion_saldo)
            SQLAux.Selected(New TField("A", "MonederoTarj_Id"))
            SQLAux.Selected(New TField("A", "Factura_Origen"))
            SQLAux.Selected(New TField("A", "Factura_Clase"))
            SQLAux.Selected(New TField("A", "Factura_Clave_Numerica"))
            SQLAux.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQLAux.Selected(New TField("A", "Factura_Folio_Electronico"))
            SQLAux.Selected(New TField("A", "Identificacion_Id"))
            SQLAux.Selected(New TField("A", "Factura_Exonera_Tipo"))
            SQLAux.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            SQLAux.Selected(New TField("A", "Factura_Exonera_Nombre"))
            SQLAux.Selected(New TField("A", "Factura_Exonera_Fecha"))
            SQLAux.Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            SQLAux.Selected(New TField("A", "Factura_Numero_CAI"))
            SQLAux.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQLAux.Selected(New TField("A", "Factura_Num_Contingencia"))
            SQLAux.Selected(New TField("A", "Factura_Autorizacion_DTE"))
            SQLAux.Selected(New TField("A", "Nivel1_Id"))
            SQLAux.Selected(New TField("A", "Nivel2_Id"))
            SQLAux.Selected(New TField("A", "Identificacion_Correo_CC"))
            SQLAux.Selected(New TField("A", "Actividad_Economica"))
            SQLAux.Selected(New TField("A", "Cliente_Registro"))
            SQLAux.Selected(New TField("A", "Cliente_Telefono"))

            ' Sucursal and the header are listed as plain sources and joined through the WHERE
            ' conditions below. The left join to Factura_Devolucion is appended after them.
            SQLAux.From(New TFrom("Sucursal", "S", True))
            SQLAux.From(New TFrom("Factura_Encabezado", "A", True))
            SQLAux.From(join)

            ' Pins the branch to the caller's company and branch. A's Emp_Id and Suc_Id are then
            ' tied to S, so only that branch's documents pass.
            SQLAux.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQLAux.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            SQLAux.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            SQLAux.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Param.DocId))
            SQLAux.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.SubDoc_id))
            SQLAux.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            ' With TParam.Id only one document id is matched. Otherwise the header date is
            ' formatted as YYYYMMdd with an empty separator and compared as text, so FechaDesde
            ' must be given in that exact digit form for one whole day.
            If Param.TipoFiltro = TParam.Id Then
                SQLAux.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                SQLAux.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
            End If
            '--------------------------------
            SQLAux2.Selected(New TField("S", "Suc_Id", "Sucursal"))
            SQLAux2.Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
            SQLAux2.Selected(New TField("A", "TipoDoc_id"))
            SQLAux2.Selected(New TField("A", "Caja_Id", "Caja"))
            SQLAux2.Selected(New TField("A", "Factura_Id", "Factura"))
            SQLAux2.Selected(New TField("A", "Factura_Numero", "FNumero"))
            SQLAux2.Selected(New TField("A", "Factura_Fecha", "Fecha"))
            SQLAux2.Selected(New TField("A", "Factura_Cliente", "Cliente"))
            SQLAux2.Selected(New TField("A", "CF_Tarjeta_Id"))
            SQLAux2.Selected(New TField("A", "Factura_Total", "Monto"))
            SQLAux2.Selected(New TField("A", "Factura_Redondeo", "Redondeo"))
            SQLAux2.Selected(New TField("A", "Cliente_Id"))
            SQLAux2.Selected(New TField("A", "Usuario_Id"))
            SQLAux2.Selected(New TField("A", "Vendedor_Id"))
            SQLAux2.Selected(New TField("A", "PreFactura_id"))
            SQLAux2.Selected(devolucion_saldo)
            SQLAux2.Selected(New TField("A", "MonederoTarj_Id"))

            SQLAux2.Selected(New TField("A", "Factura_Origen"))
            SQLAux2.Selected(New TField("A", "Factura_Clase"))
            SQLAux2.Selected(New TField("A", "Factura_Clave_Numerica"))
            SQLAux2.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQLAux2.Selected(New TField("A", "Factura_Folio_Electronico"))
            SQLAux2.Selected(New TField("A", "Identificacion_Id"))
            SQLAux2.Selected(New TField("A", "Factura_Exonera_Tipo"))
            SQLAux2.Selected(New TField("A", "Factura_Exonera_NumDoc"))
            SQLAux2.Selected(New TField("A", "Factura_Exonera_Nombre"))
            SQLAux2.Selected(New TField("A", "Factura_Exonera_Fecha"))
            SQLAux2.Selected(New TField("A", "Factura_Exonera_Porcentaje"))
            SQLAux2.Selected(New TField("A", "Factura_Numero_CAI"))
            SQLAux2.Selected(New TField("A", "SubDoc_Tipo_Consecutivo"))
            SQLAux2.Selected(New TField("A", "Factura_Num_Contingencia"))
            SQLAux2.Selected(New TField("A", "Factura_Autorizacion_DTE"))
            SQLAux2.Selected(New TField("A", "Nivel1_Id"))
            SQLAux2.Selected(New TField("A", "Nivel2_Id"))
            SQLAux2.Selected(New TField("A", "Identificacion_Correo_CC"))
            SQLAux2.Selected(New TField("A", "Actividad_Economica"))
            SQLAux2.Selected(New TField("A", "Cliente_Registro"))
            SQLAux2.Selected(New TField("A", "Cliente_Telefono"))

            SQLAux2.From(New TFrom("Sucursal", "S", True))
            ' Same filters as the first query but over Ticket_Encabezado. The shared join
            ' therefore matches return rows against ticket ids as well.
            SQLAux2.From(New TFrom("Ticket_Encabezado", "A", True))
            SQLAux2.From(join)

            SQLAux2.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQLAux2.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))

            SQLAux2.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("S", "Emp_Id"))
            SQLAux2.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(Param.DocId))
            SQLAux2.Where(New TField("A", "SubDoc_Id"), OperadoresFiltros.Igual, New TValue(Param.SubDoc_id))
            SQLAux2.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("S", "Suc_Id"))

            If Param.TipoFiltro = TParam.Id Then
                SQLAux2.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))
            Else
                SQLAux2.Where(New TDateTOString(New TField("A", "Factura_Fecha"), FormatoFechas.YYYYMMdd, ""), OperadoresFiltros.Igual, New TValue(Param.FechaDesde))
            End If

            ' Sorts by branch name ascending, then newest id first. The ordering is attached only
            ' to the second query added to the union.
            SQLAux2.OrdenBy(New TField("S", "Suc_Nombre"), TipoOrden.Ascendente)
            SQLAux2.OrdenBy(New TField("A", "Factura_Id"), TipoOrden.Descendente)
            '------------
            union.AddSql(SQLAux)
            union.AddSql(SQLAux2)


            ' An Open failure is turned into an exception carrying union.MSG_Error, so it reaches
            ' the Catch below and is logged there.
            If union.Open Then
                Dim dr As DataRow
                ' Clear runs before the new table is added, so rows from an earlier call are not
                ' mixed with this result.
                Me._Eof = union.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(union.Data)

                If union.RowCount > 0 Then
                    dr = union.Data.Rows(0)
                    ' Every row was filtered on Param.DocId, so testing the first row amounts to
                    ' testing whether the requested document type is 2.
                    If dr.Item("TipoDoc_Id") = 2 Then 'apartado
                        ' Searches on the same connection for the company and branch with Estado
                        ' "AN", passing "AP", Param.Cadena and Param.Id. A match makes the method
                        ' report False and no match reports True. In both cases the union result
                        ' stays loaded in _Data.
                        Dim apartado As New TApartadoEncabezado(_Transaccion.Conexion)

                        apartado.Col.Emp_Id = Param.Empresa
                        apartado.Col.Suc_Id = Param.Sucursal
                        apartado.Col.Estado = "AN"
                        If apartado.Buscar_Apartados("AP", Param.Cadena, Param.Id) Then
                            Return False
                        Else
                            Return True
                        End If
                    End If
                End If

                Me._MsgError = ""
                Me._Cols.Initialize()
                Return True
            Else
                Throw New Exception(union.MSG_Error)
            End If
        Catch ex As Exception
            ' Logs under the method's own name, then records the message in _MsgError for the
            ' caller.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, "List_Fact_For_Devolucion")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists the orders of one delivery person in one CC whose status is F or R. Each order comes
    ''' with its location and a service total taken from Exp_Orden_Servicio_Par.
    ''' </summary>
    Public Function List_Orden_Repartidor(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pRepartidor As Integer, ByVal pServicio_id As Integer) As Boolean
        Try

            Dim servicio_total As TIsNull
            Dim join As TJoin

            ' Orders with no matching service row report a Servicio_Total of 0 instead of null.
            servicio_total = New TIsNull(New TField("C", "Servicio_Total"), New TValue(0), "Servicio_Total")

            join = New TJoin(TTipoJoin.Left, "Exp_Orden_Servicio_Par", "C", True)

            join.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            join.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("C", "CC_Id"))
            join.Where(New TField("A", "Orden_id"), OperadoresFiltros.Igual, New TField("C", "Orden_id"))
            ' A pServicio_id of 0 or less adds no service filter. In that case an order matching
            ' several service rows is returned once per row, because the join is one-to-many.
            If pServicio_id > 0 Then
                join.Where(New TField("C", "Servicio_Id"), OperadoresFiltros.Igual, New TValue(pServicio_id))
            End If


            Dim SQLAux As TQuery = New TQuery(Me._Transaccion.Conexion)

            SQLAux.Selected(New TField("A", "Orden_Id"))
            SQLAux.Selected(New TField("D", "Ubicacion_id"))
            SQLAux.Selected(New TField("D", "Ubicacion_Nombre"))
            SQLAux.Selected(New TField("A", "Orden_Total"))
            SQLAux.Selected(servicio_total)

            'orden encabezado
            SQLAux.From(New TFrom("Exp_Repartidor", "B", True))
            ' The delivery person and location tables are joined through the WHERE. An order whose
            ' Repartidor_Id or Ubicacion_Id has no row in those tables is dropped.
            SQLAux.From(New TFrom("Exp_Ubicacion", "D", True))
            SQLAux.From(New TFrom("Exp_orden_Encabezado_Par", "A", True))


            SQLAux.From(join)

            ' Ties the order to Exp_Repartidor by company, CC and delivery person.
            SQLAux.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            SQLAux.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TField("B", "CC_Id"))
            SQLAux.Where(New TField("A", "Repartidor_Id"), OperadoresFiltros.Igual, New TField("B", "Repartidor_Id"))

            ' Ties the order to its location by company and Ubicacion_Id.
            SQLAux.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            SQLAux.Where(New TField("A", "Ubicacion_Id"), OperadoresFiltros.Igual, New TField("D", "Ubicacion_Id"))

            SQLAux.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            SQLAux.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(pCC_Id))
            SQLAux.Where(New TField("A", "Repartidor_id"), OperadoresFiltros.Igual, New TValue(pRepartidor))
            ' The status set is passed as a literal SQL fragment, so each code must keep its own
            ' quotes and commas.
            SQLAux.Where(New TField("A", "Estatus_id"), OperadoresFiltros.En, New TConjunto("'F','R'"))

            ' Here an Open failure is logged and returned directly instead of being thrown. Unlike
            ' the first method, _Cols is not reinitialized on success.
            If SQLAux.Open Then
                Me._Eof = SQLAux.RowCount <= 0
                Me.Clear()
                Me._Data.Tables.Add(SQLAux.Data)
                Me._MsgError = ""
                Return True

            Else
                WELVAVEX.MENSAJES.Save_Msg(Me, SQLAux.MSG_Error, "List_Orden_Repartidor")
                Me._MsgError = SQLAux.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Logs with ex.Source rather than the method name as the location.
            WELVAVEX.MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
