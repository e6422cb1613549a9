' Loads invoice data for reprinting and for the current invoice's detail by building SQL through
' the TQuery, TJoin and TUnion builders, all on the connection of the current transaction. The two
' reprint loaders filter by company, document type, branch, register and invoice id taken from a
' ParamFilter. They add their results to the shared _Data DataSet as the tables "Servicios" and
' "Impuesto", and report problems through _MsgError. Consultar_Detalle instead reads its keys from
' the current record in _Cols and hands its "Detalle" table back to the caller rather than adding
' it to _Data.
Imports WELVAVEX.AccesoDatos

Partial Public Class TFacturaInv
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Reads the service lines of table pTabla together with the service name and tax. Returns True
    ''' only when at least one row comes back. With zero rows it sets "No hay datos" and returns
    ''' False. A failed open is thrown and caught, so the query's error text ends up in _MsgError.
    ''' </summary>
    Private Function Carga_Servicios_Reimpresion(pParam As WELVAVEX.AccesoTablas.ParamFilter, pTabla As String) As Boolean
        Try

            'NOTA: Facturas de servicio solo va a tener un detalle así que esta reimpresion
            Dim Join1 As New TJoin(TTipoJoin.Left, "PV_Servicio", "PVS", True)
            ' The join matches on both company and service id, so a catalog row from another
            ' company never attaches. As a left join, a line whose service is missing from the
            ' catalog is still returned, with a null Servicio_Nombre.
            Join1.Where(New TField("FDS", "Emp_id"), OperadoresFiltros.Igual, New TField("PVS", "Emp_Id"))
            Join1.Where(New TField("FDS", "Servicio_id"), OperadoresFiltros.Igual, New TField("PVS", "Servicio_Id"))

            ' NOTA: Como factura de servicios solo tiene un detalle puedo incluira impuesto
            Dim JoinImp1 As New TJoin(TTipoJoin.Left, "PV_Servicio_Impuesto", "PVSI", True)
            ' Same company-and-service key as the catalog join. Each matching tax row produces its
            ' own result row, so a service with two tax rows would return its line twice.
            JoinImp1.Where(New TField("FDS", "Emp_id"), OperadoresFiltros.Igual, New TField("PVSI", "Emp_Id"))
            JoinImp1.Where(New TField("FDS", "Servicio_id"), OperadoresFiltros.Igual, New TField("PVSI", "Servicio_Id"))

            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With Q1
                .Selected(New TField("FDS", "Emp_Id"))
                .Selected(New TField("FDS", "TipoDoc_id"))
                .Selected(New TField("FDS", "Suc_Id"))
                .Selected(New TField("FDS", "Caja_Id"))
                .Selected(New TField("FDS", "Factura_Id"))
                .Selected(New TField("FDS", "Servicio_id"))
                .Selected(New TField("PVS", "Servicio_Nombre"))
                .Selected(New TField("FDS", "Detalle_Monto"))
                .Selected(New TField("FDS", "Detalle_Impuesto"))
                .Selected(New TField("FDS", "Detalle_Total"))
                ' Saldo is returned as the constant 0 rather than read from the table.
                .Selected(New TValue(0, "Detalle_Saldo"))
                ' Holds the tax id when a tax row matched; otherwise the left join yields null and
                ' the column becomes "0". For example, a service with no PV_Servicio_Impuesto row
                ' gives Tiene_Impuesto = "0".
                .Selected(New TIsNull(New TField("PVSI", "Impuesto_Id"), New TValue("0"), "Tiene_Impuesto"))
                .From(New TFrom(pTabla, "FDS", True))
                .From(Join1)
                .From(JoinImp1)
                .Where(New TField("FDS", "Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("FDS", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
                .Where(New TField("FDS", "Suc_id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("FDS", "Caja_id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
                .Where(New TField("FDS", "Factura_id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
                ' Lines with a total of zero or below are excluded. An invoice whose only line
                ' totals 0 therefore ends in "No hay datos".
                .Where(New TField("FDS", "Detalle_Total"), OperadoresFiltros.Mayor, New TValue(0))
            End With

            ' Throwing here sends control to the Catch, which copies the message into _MsgError
            ' and returns False.
            If Not Q1.Open Then Throw New Exception(Q1.MSG_Error)
            If Q1.RowCount > 0 Then
                ' Consumers of _Data find the table by this name. If _Data already holds a
                ' "Servicios" table, Tables.Add raises an exception that is handled by the Catch.
                Q1.Data.TableName = "Servicios"
                Me._Data.Tables.Add(Q1.Data)
            Else
                _MsgError = "No hay datos"
                Carga_Servicios_Reimpresion = False
                Exit Function
            End If
            Q1 = Nothing

            Carga_Servicios_Reimpresion = True
        Catch ex As Exception
            _MsgError = ex.Message
            Carga_Servicios_Reimpresion = False
        End Try
    End Function

    ''' <summary>
    ''' Combines taxes from item lines and from service lines into one total per tax. The result
    ''' starts as True and changes to False only when an exception is caught.
    ''' </summary>
    Private Function Carga_Impuesto_Reimpresion(pParam As WELVAVEX.AccesoTablas.ParamFilter, pTabla As String) As Boolean
        Carga_Impuesto_Reimpresion = True
        Try
            Dim Join1 As New TJoin(TTipoJoin.Left, "Impuesto", "I", True)
            Join1.Where(New TField("FDI", "Emp_Id"), OperadoresFiltros.Igual, New TField("I", "Emp_Id"))
            Join1.Where(New TField("FDI", "Impuesto_Id"), OperadoresFiltros.Igual, New TField("I", "Impuesto_Id"))

            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With Q1
                .Selected(New TField("FDI", "Emp_Id"))
                .Selected(New TField("FDI", "Impuesto_Id"))
                .Selected(New TField("I", "Impuesto_Nombre"))
                ' Computes each item-tax row as |price| × (percent / 100) × quantity before
                ' summing. For example, price -50, 13 % and quantity 2 gives 50 × 0.13 × 2 = 13.
                ' Abs keeps the amount positive even for negative prices.
                .Selected(New TSum(New TField("(Abs(FDI.Impuesto_Precio) * (FDI.Impuesto_Porc / 100)) * FDI.Impuesto_Cant"), "Impuesto_Monto"))
                .From(New TFrom(pTabla & "_Detalle_Impuestos", "FDI", True))
                .From(Join1)
                .Where(New TField("FDI", "Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("FDI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
                .Where(New TField("FDI", "Suc_id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("FDI", "Caja_id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
                .Where(New TField("FDI", "Factura_id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
            End With

            Dim Q2 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With Q2
                .Selected(New TField("FDI", "Emp_Id"))
                .Selected(New TField("FDI", "Impuesto_Id"))
                .Selected(New TField("I", "Impuesto_Nombre"))
                ' Service taxes already store their amount, so it is summed directly and grouped
                ' by company, tax id and tax name.
                .Selected(New TField("", "Sum(FDI.Impuesto_Monto)", "Impuesto_Monto"))
                .From(New TFrom(pTabla & "_Detalle_Servicio_Impuesto", "FDI", True))
                ' Reuses Join1 from the first query; this works because both queries alias their
                ' source table as FDI.
                .From(Join1)
                .Where(New TField("FDI", "Emp_id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("FDI", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(pParam.TipoElemento))
                .Where(New TField("FDI", "Suc_id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("FDI", "Caja_id"), OperadoresFiltros.Igual, New TValue(pParam.Caja))
                .Where(New TField("FDI", "Factura_id"), OperadoresFiltros.Igual, New TValue(pParam.Id))
                .GroupBy("FDI", "Emp_Id")
                .GroupBy("FDI", "Impuesto_Id")
                .GroupBy("I", "Impuesto_Nombre")
            End With

            Dim U As New TUnion(Me._Transaccion.Conexion)
            ' UNION ALL keeps identical rows. A plain UNION would collapse an item-tax row and a
            ' service-tax row that had the same tax and amount, and undercount the total.
            U.Aplicar_Union_All = True
            U.AddSql(Q1)
            U.AddSql(Q2)

            Dim Q3 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            With Q3
                .Selected(New TField("Imp", "Emp_Id"))
                .Selected(New TField("Imp", "Impuesto_Id"))
                .Selected(New TField("Imp", "Impuesto_Nombre"))
                .Selected(New TField("", "Sum(Imp.Impuesto_Monto)", "Impuesto_Monto"))
                ' The outer query sums both sources per tax. For example, item rows totaling 13
                ' plus service rows totaling 5 for the same tax yield one row of 18.
                .From(New TFrom(U, "Imp"))
                .GroupBy("Imp", "Emp_Id")
                .GroupBy("Imp", "Impuesto_Id")
                .GroupBy("Imp", "Impuesto_Nombre")
            End With

            ' If the query fails or finds nothing, no "Impuesto" table is added and the function
            ' still returns True, so consumers must allow for the table to be absent.
            If Q3.Open Then
                If Q3.RowCount > 0 Then
                    Q3.Data.TableName = "Impuesto"
                    Me._Data.Tables.Add(Q3.Data)
                End If
            End If
            Q3 = Nothing
        Catch ex As Exception
            Carga_Impuesto_Reimpresion = False
            _MsgError = ex.Message
        End Try
    End Function

    ''' <summary>
    ''' Record_Load does nothing for this class.
    ''' </summary>
    Protected Overrides Sub Record_Load()
    End Sub

    ''' <summary>
    ''' Returns 1 on every call, regardless of existing records.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Return 1
    End Function

    ''' <summary>
    ''' Esta funcion carga todo el detalle de la factura actual
    ''' </summary>
    Private Function Consultar_Detalle(Optional ByVal pVerficaSaldo As Boolean = True) As DataTable
        ' Joins the ticket detail lines of the invoice identified by _Cols to Articulo_Info and
        ' Articulo_x_Sucursal through WHERE equalities. As with an inner join, a line whose
        ' article lacks either row is dropped.
        Try
            Dim Q1 As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' Both expressions compute Detalle_Cantidad − Detalle_Saldo under different aliases.
            ' For example, quantity 5 with saldo 2 gives Cantidad = 3 and Cantidad_Dev = 3.
            Dim Exp_Cant As New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad")
            Dim Exp_CantDev As New TExpOperation(New TField("A", "Detalle_Cantidad"), OperacionExp.Resta, New TField("A", "Detalle_Saldo"), "Cantidad_Dev")

            With Q1
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "TipoDoc_id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Caja_Id"))
                .Selected(New TField("A", "Factura_Id"))
                .Selected(New TField("A", "Detalle_Id"))
                .Selected(New TField("A", "Articulo_Id"))
                .Selected(New TField("B", "Articulo_Nombre"))
                .Selected(New TField("A", "Bodega_Id"))
                .Selected(New TField("A", "Detalle_Fecha", "Fecha"))
                .Selected(Exp_Cant)
                .Selected(Exp_CantDev)
                .Selected(New TField("A", "Detalle_Saldo", "Saldo"))
                .Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Unitario"))
                .Selected(New TField("A", "Detalle_Precio_Unitario", "Precio_Unitario"))
                .Selected(New TField("A", "Detalle_Descuento_Monto", "Descuento_Monto"))
                .Selected(New TField("A", "Detalle_Descuento_Porc", "Descuento_Porc"))
                .Selected(New TField("A", "Detalle_Impuesto_Monto", "Impuesto_Monto"))
                .Selected(New TField("A", "Detalle_Impuesto_Porc", "Impuesto_Porc"))
                .Selected(New TField("A", "Detalle_Gasto_Monto", "Gasto_Monto"))
                .Selected(New TField("A", "Detalle_Puntaje", "Puntaje"))
                .Selected(New TField("A", "Detalle_Total", "Total"))
                .Selected(New TField("A", "Detalle_AcumMonedero", "AcumMonedero"))
                .Selected(New TField("A", "Detalle_PorcMonedero", "PorcMonedero"))
                .Selected(New TField("A", "Detalle_Regalo", "Regalo"))
                .Selected(New TField("A", "Detalle_Costo_Unitario_Dolar", "Costo_Unitario_Dolar"))
                .Selected(New TField("A", "Detalle_Tipo_Cambio", "Tipo_Cambio"))
                .Selected(New TField("C", "AxS_Costo_Actual", "Costo_Promedio"))
                .Selected(New TField("C", "AxS_Costo_Actual_Dolar", "Costo_Promedio_Dolar"))
                ' Every row receives the constant cost-handling code "CACTU". Costo_Fact repeats
                ' the unit cost already selected as Costo_Unitario.
                .Selected(New TValue("CACTU", "Manejo_Costo"))
                .Selected(New TField("A", "Detalle_Costo_Unitario", "Costo_Fact"))
                .Selected(New TField("A", "Detalle_Unidad_Simbolo", "Unidad_Simbolo"))
                .Selected(New TField("A", "Detalle_Peso_Total", "Peso_Total"))
                .Selected(New TField("B", "Articulo_Aplica_Lote"))
                .Selected(New TField("B", "Articulo_Vence"))
                .Selected(New TField("B", "Articulo_Dias_Vence"))
                .Selected(New TField("B", "Articulo_Decimales"))
                .From(New TFrom("Ticket_Detalle", "A", True))
                .From(New TFrom("Articulo_Info", "B", True))
                .From(New TFrom("Articulo_x_Sucursal", "C", True))
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                ' The three accepted document types are added as OR conditions. Which rows they
                ' admit depends on how TQuery groups them with the surrounding AND filters.
                .WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(WELVAVEX.AccesoTablas.TTipoDoc.Factura))
                .WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(WELVAVEX.AccesoTablas.TTipoDoc.Venta_contado))
                .WhereOR(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(WELVAVEX.AccesoTablas.TTipoDoc.Ingreso_Taller))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
                .Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
                .Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
                .Where(New TField("C", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

                ' With the default True, only lines whose quantity exceeds their saldo are kept,
                ' meaning Cantidad is positive; quantity 5 with saldo 5 is excluded. Passing False
                ' returns every line.
                If pVerficaSaldo Then .Where(New TField("A", "Detalle_Cantidad"), OperadoresFiltros.Mayor, New TField("A", "Detalle_Saldo"))

                ' On success the caller receives the query's own DataTable named "Detalle". On
                ' failure the error is logged with this method's name, stored in _MsgError, and
                ' Nothing is returned, so callers must test for Nothing.
                If .Open Then
                    .Data.TableName = "Detalle"
                    Return .Data
                Else
                    WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, .MSG_Error, "Consultar_Detalle")
                    _MsgError = .MSG_Error
                    Return Nothing
                End If
            End With
        Catch ex As Exception
            ' Exceptions are logged with ex.Source in place of the method name, then handled the
            ' same way as a failed open.
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

End Class
