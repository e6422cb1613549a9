' Copies an order's rows out of the three Exp_Orden_Detalle_*_Par tables into the matching
' Exp_Orden_Detalle_* tables, queues the order in Exp_Cola_Respaldo_Orden, looks up an order's key
' and status, and writes the header of a Regalia record. Every statement runs on the connection of
' the shared _Transaccion, so these writes belong to whatever transaction the caller has opened
' around them. The methods that catch errors report failure by returning False and leaving the
' reason in _MsgError, and the caller must check that result. Obtener_Siguiente_Id_Regalia instead
' lets its exception reach the caller. Insertar_Regalia_Encabezado writes whatever _Regalia_Id
' holds at that moment, so that field must be set before it is called.
Partial Public Class TFactura
    Inherits WELVAVEX.AccesoTablas.TManagerTable

    ''' <summary>
    ''' Builds one INSERT ... SELECT that copies the convenio detail of a single order, named by
    ''' company, cost centre and order id, from the _Par table into the permanent table. The rows
    ''' are never read into memory.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Convenio(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean
        Try
            Dim mInserta As New AccesoDatos.TInsert(_Transaccion.Conexion)

            mInserta.Table = "Exp_Orden_Detalle_Convenio"
            ' Each Into pairs a target column with a source column of the same name, because the
            ' value is a TField and not a TValue. Adding a column here means adding it at both
            ' ends.
            mInserta.Into("Emp_Id", New AccesoDatos.TField("Emp_Id"))
            mInserta.Into("CC_Id", New AccesoDatos.TField("CC_Id"))
            mInserta.Into("Orden_Id", New AccesoDatos.TField("Orden_Id"))
            mInserta.Into("Convenio_Id", New AccesoDatos.TField("Convenio_Id"))
            mInserta.Into("Convenio_Nombre", New AccesoDatos.TField("Convenio_Nombre"))
            mInserta.Into("Convenio_Imprime_Ticket", New AccesoDatos.TField("Convenio_Imprime_Ticket"))
            mInserta.Into("Convenio_Porc_Copago", New AccesoDatos.TField("Convenio_Porc_Copago"))
            mInserta.Into("Convenio_Afiliado_Id", New AccesoDatos.TField("Convenio_Afiliado_Id"))
            mInserta.Into("Afiliado_Nombre", New AccesoDatos.TField("Afiliado_Nombre"))
            mInserta.Into("Afiliado_Numero_Carne", New AccesoDatos.TField("Afiliado_Numero_Carne"))
            mInserta.Into("Parentesco_Id", New AccesoDatos.TField("Parentesco_Id"))
            mInserta.Into("Parentesco_Nombre", New AccesoDatos.TField("Parentesco_Nombre"))
            mInserta.Into("Convenio_OC_Numero", New AccesoDatos.TField("Convenio_OC_Numero"))
            mInserta.Into("Convenio_OC_Monto", New AccesoDatos.TField("Convenio_OC_Monto"))
            mInserta.Into("Convenio_Monto_Copago", New AccesoDatos.TField("Convenio_Monto_Copago"))
            mInserta.Into("Convenio_Monto_Cliente", New AccesoDatos.TField("Convenio_Monto_Cliente"))
            mInserta.Into("FP_Efectivo", New AccesoDatos.TField("FP_Efectivo"))
            mInserta.Into("FP_Tarjeta", New AccesoDatos.TField("FP_Tarjeta"))
            mInserta.Into("FP_Cheque", New AccesoDatos.TField("FP_Cheque"))
            mInserta.Into("FP_Monedero", New AccesoDatos.TField("FP_Monedero"))
            mInserta.Into("FP_NotaCredito", New AccesoDatos.TField("FP_NotaCredito"))
            mInserta.Into("FP_Cupon", New AccesoDatos.TField("FP_Cupon"))
            mInserta.Into("Convenio_Cantidad_Cuotas", New AccesoDatos.TField("Convenio_Cantidad_Cuotas"))
            mInserta.Into("Convenio_Afiliado_Id_Titular", New AccesoDatos.TField("Convenio_Afiliado_Id_Titular"))
            mInserta.Into("Afiliado_Identificacion", New AccesoDatos.TField("Afiliado_Identificacion"))

            ' The source table for the SELECT part. The three Where calls below limit the copy to
            ' this one order.
            mInserta.From(New AccesoDatos.TFrom("Exp_Orden_Detalle_Convenio_Par", True))

            mInserta.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmp_Id))
            mInserta.Where(New AccesoDatos.TField("CC_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pCC_Id))
            mInserta.Where(New AccesoDatos.TField("Orden_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pOrden_Id))

            ' Execute signals failure by returning False. The error is rethrown so that the Catch
            ' below gives it the same prefix as any other exception.
            If Not mInserta.Execute() Then
                Throw New Exception(mInserta.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            ' The "Express-Conv" prefix tells this step's failures apart from those of the FP and
            ' Lab copies, which fill the same _MsgError.
            _MsgError = "Express-Conv " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the order's convenio payment lines from Exp_Orden_Detalle_Convenio_FP_Par in the same
    ''' way. It is keyed by the same three values and reports failures with the prefix
    ''' "Express-ConvFP".
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Convenio_FP(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean
        Try
            Dim mInserta As New AccesoDatos.TInsert(_Transaccion.Conexion)

            mInserta.Table = "Exp_Orden_Detalle_Convenio_FP"
            mInserta.Into("Emp_Id", New AccesoDatos.TField("Emp_Id"))
            mInserta.Into("CC_Id", New AccesoDatos.TField("CC_Id"))
            mInserta.Into("Orden_Id", New AccesoDatos.TField("Orden_Id"))
            mInserta.Into("Tipo_Id", New AccesoDatos.TField("Tipo_Id"))
            mInserta.Into("Pago_Id", New AccesoDatos.TField("Pago_Id"))
            mInserta.Into("Pago_Fecha", New AccesoDatos.TField("Pago_Fecha"))
            mInserta.Into("Pago_Numero", New AccesoDatos.TField("Pago_Numero"))
            mInserta.Into("Pago_Descripcion", New AccesoDatos.TField("Pago_Descripcion"))
            mInserta.Into("Pago_Aprobacion", New AccesoDatos.TField("Pago_Aprobacion"))
            mInserta.Into("Banco_Id", New AccesoDatos.TField("Banco_Id"))
            mInserta.Into("MonederoTarj_Id", New AccesoDatos.TField("MonederoTarj_Id"))
            mInserta.Into("Moneda_Id", New AccesoDatos.TField("Moneda_Id"))
            mInserta.Into("Tarjeta_id", New AccesoDatos.TField("Tarjeta_id"))
            mInserta.Into("Pago_Total", New AccesoDatos.TField("Pago_Total"))
            mInserta.Into("Pago_Total_Moneda", New AccesoDatos.TField("Pago_Total_Moneda"))
            mInserta.Into("Pago_Total_Tipo_Cambio", New AccesoDatos.TField("Pago_Total_Tipo_Cambio"))
            mInserta.Into("Pago_Suc_Ref", New AccesoDatos.TField("Pago_Suc_Ref"))
            mInserta.Into("Pago_Caj_Ref", New AccesoDatos.TField("Pago_Caj_Ref"))
            mInserta.Into("Pago_Fac_Ref", New AccesoDatos.TField("Pago_Fac_Ref"))
            mInserta.Into("Pago_Fecha_Vencimiento", New AccesoDatos.TField("Pago_Fecha_Vencimiento"))
            mInserta.Into("Pago_Cupon_Automatico", New AccesoDatos.TField("Pago_Cupon_Automatico"))

            ' All 21 columns listed above are read by name from this table. A column that is
            ' missing on either side makes Execute fail, and the method then returns False.
            mInserta.From(New AccesoDatos.TFrom("Exp_Orden_Detalle_Convenio_FP_Par", True))

            mInserta.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmp_Id))
            mInserta.Where(New AccesoDatos.TField("CC_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pCC_Id))
            mInserta.Where(New AccesoDatos.TField("Orden_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pOrden_Id))

            If Not mInserta.Execute() Then
                Throw New Exception(mInserta.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = "Express-ConvFP " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the order's laboratory discount rows with the same single INSERT ... SELECT pattern
    ''' and the same three-part key. Its failures carry the prefix "Express-Lab".
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Detalle_Laboratorio_Descuento(ByVal pEmp_Id As Int32, ByVal pCC_Id As Int32, ByVal pOrden_Id As Int64) As Boolean
        Try
            Dim mInserta As New AccesoDatos.TInsert(_Transaccion.Conexion)

            mInserta.Table = "Exp_Orden_Detalle_Laboratorio_Descuento"
            mInserta.Into("Emp_Id", New AccesoDatos.TField("Emp_Id"))
            mInserta.Into("CC_Id", New AccesoDatos.TField("CC_Id"))
            mInserta.Into("Orden_Id", New AccesoDatos.TField("Orden_Id"))
            mInserta.Into("Laboratorio_Descuento_Venta_Id", New AccesoDatos.TField("Laboratorio_Descuento_Venta_Id"))
            mInserta.Into("Laboratorio_Monto", New AccesoDatos.TField("Laboratorio_Monto"))
            mInserta.Into("Cliente_Id", New AccesoDatos.TField("Cliente_Id"))

            mInserta.From(New AccesoDatos.TFrom("Exp_Orden_Detalle_Laboratorio_Descuento_Par", True))

            mInserta.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pEmp_Id))
            mInserta.Where(New AccesoDatos.TField("CC_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pCC_Id))
            mInserta.Where(New AccesoDatos.TField("Orden_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(pOrden_Id))

            If Not mInserta.Execute() Then
                Throw New Exception(mInserta.MSG_Error)
            End If

            Return True

        Catch ex As Exception
            _MsgError = "Express-Lab " & ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds one row for the order to Exp_Cola_Respaldo_Orden. The values are the ones passed in,
    ''' not values copied from another table.
    ''' </summary>
    Private Function Express_Pasa_Orden_Historia_Cola(ByVal pEmp_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Integer, ByVal pUsuario As Integer) As Boolean
        Try
            Dim mInserta As New AccesoDatos.TInsert(_Transaccion.Conexion)

            mInserta.Table = "Exp_Cola_Respaldo_Orden"
            ' These are TValue arguments, so literal values are inserted instead of source columns
            ' being copied.
            mInserta.Into("Emp_Id", New AccesoDatos.TValue(pEmp_Id))
            mInserta.Into("CC_Id", New AccesoDatos.TValue(pCC_Id))
            mInserta.Into("Orden_Id", New AccesoDatos.TValue(pOrden_Id))
            mInserta.Into("Usuario_Id", New AccesoDatos.TValue(pUsuario))
            ' Cola_Fec_Inclusion is filled by a TGetDate expression, so the caller passes no
            ' timestamp.
            mInserta.Into("Cola_Fec_Inclusion", New AccesoDatos.TGetDate)

            If mInserta.Execute Then
                Return True
            Else
                ' This branch alone also logs the error through Save_Msg. Its _MsgError gets no
                ' prefix, and an exception thrown before this point is not logged.
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, mInserta.MSG_Error, "Express_Pasa_Orden_Historia_Cola")
                _MsgError = mInserta.MSG_Error
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Finds the Exp_Orden_Encabezado_Par row whose key matches the first FacturaExpress row. If
    ''' one exists, it is attached to _Cols.Detalle as the table "OrdenExpress".
    ''' </summary>
    Public Function Express_Encabezado_ListKey() As Boolean

        Dim mDataRowEncabezado As DataRow

        Try


            ' If FacturaExpress is missing or empty, this line throws. The Catch then turns that
            ' into a return of False with the message in _MsgError.
            mDataRowEncabezado = _Cols.Detalle.Tables("FacturaExpress").Rows(0)
            If Not IsNothing(mDataRowEncabezado) Then
                Dim mQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

                mQuery.Selected(New AccesoDatos.TField("Emp_Id"))
                mQuery.Selected(New AccesoDatos.TField("CC_Id"))
                mQuery.Selected(New AccesoDatos.TField("Orden_Id"))
                mQuery.Selected(New AccesoDatos.TField("Estatus_Id"))
                mQuery.From(New AccesoDatos.TFrom("Exp_Orden_Encabezado_Par", True))
                mQuery.Where(New AccesoDatos.TField("Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(mDataRowEncabezado.Item("Emp_Id")))
                mQuery.Where(New AccesoDatos.TField("CC_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(mDataRowEncabezado.Item("CC_Id")))
                mQuery.Where(New AccesoDatos.TField("Orden_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(mDataRowEncabezado.Item("Orden_Id")))


                ' Open returning False is turned into an exception, so a query that fails and a
                ' missing header both end in the same False path.
                If mQuery.Open = True Then
                    ' When nothing matches, the method still returns True but adds no table.
                    ' Callers must check for "OrdenExpress" before they read it.
                    If mQuery.RowCount > 0 Then
                        mQuery.Data.TableName = "OrdenExpress"
                        ' DataSet.Tables.Add rejects a second table with the same name. A second
                        ' call that finds rows while "OrdenExpress" is still attached therefore
                        ' fails and returns False.
                        _Cols.Detalle.Tables.Add(mQuery.Data)
                    End If
                Else
                    Throw New Exception(mQuery.MSG_Error)
                End If

            End If


            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works out the next Regalia_Id for the company, branch and till held in _Cols as the current
    ''' maximum plus one. This method only reads the maximum; nothing here reserves the number.
    ''' </summary>
    Private Function Obtener_Siguiente_Id_Regalia() As Int64
        Dim mQuery As New AccesoDatos.TQuery(_Transaccion.Conexion)

        ' MAX without grouping always yields exactly one row, so Rows(0) below exists even when no
        ' regalia has been recorded.
        mQuery.Selected(New AccesoDatos.TMax(New AccesoDatos.TField("A", "Regalia_Id"), "Maximo"))
        mQuery.From(New AccesoDatos.TFrom("Regalia_Encabezado", "A", True))
        mQuery.Where(New AccesoDatos.TField("A", "Emp_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Cols.Emp_Id))
        mQuery.Where(New AccesoDatos.TField("A", "Suc_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Cols.Suc_Id))
        mQuery.Where(New AccesoDatos.TField("A", "Caja_Id"), AccesoDatos.OperadoresFiltros.igual, New AccesoDatos.TValue(_Cols.Caja_Id))

        If mQuery.Open Then
            ' When there are no rows for this company, branch and till, MAX is NULL and numbering
            ' starts at 1.
            If IsDBNull(mQuery.Data.Rows(0)("Maximo")) Then
                Return 1
            Else
                ' For example, if the highest stored Regalia_Id is 41, the maximum plus one gives
                ' 42.
                Return CLng(mQuery.Data.Rows(0)("Maximo") + 1)
            End If
        Else

            ' A failed query raises an exception that carries the query's error message.
            Throw New Exception(mQuery.MSG_Error)

        End If

    End Function

    ''' <summary>
    ''' Writes one Regalia_Encabezado row. The values come from the first row of _Data's
    ''' "Encabezado" table, plus _Regalia_Id, the given preventa id and _Cols.Fecha.
    ''' </summary>
    Private Function Insertar_Regalia_Encabezado(ByVal pPreventa_Id As Int64) As Boolean
        Try
            Dim mInserta As New AccesoDatos.TInsert(Me._Transaccion.Conexion)
            ' Only row 0 is used, so any other header rows are ignored. If the table is empty, the
            ' exception is caught and the method returns False.
            Dim mRowEncabezado As DataRow = _Data.Tables("Encabezado").Rows(0)

            mInserta.Table = "Regalia_Encabezado"

            mInserta.Into("Emp_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Emp_Id")))
            mInserta.Into("Suc_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Suc_Id")))
            mInserta.Into("Caja_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Caja_Id")))
            ' The id comes from the _Regalia_Id field, not from a parameter, so it has to hold the
            ' intended number before this call.
            mInserta.Into("Regalia_Id", New AccesoDatos.TValue(_Regalia_Id))
            mInserta.Into("Preventa_Id", New AccesoDatos.TValue(pPreventa_Id))
            mInserta.Into("Bodega_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Bodega_Id")))
            mInserta.Into("Cliente_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Cliente_Id")))
            mInserta.Into("Operacion_id", New AccesoDatos.TValue(mRowEncabezado.Item("Operacion_id")))
            mInserta.Into("Cierre_id", New AccesoDatos.TValue(mRowEncabezado.Item("Cierre_id")))

            mInserta.Into("Usuario_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Usuario_Id")))
            mInserta.Into("Vendedor_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Vendedor_Id")))
            ' The date comes from _Cols.Fecha and not from the header row, so it matches the date
            ' that the rest of the class uses.
            mInserta.Into("Regalia_Fecha", New AccesoDatos.TValue(_Cols.Fecha))
            mInserta.Into("Regalia_Articulos", New AccesoDatos.TValue(mRowEncabezado.Item("Articulos")))
            mInserta.Into("Regalia_Cliente", New AccesoDatos.TValue(mRowEncabezado.Item("Cliente")))
            mInserta.Into("Regalia_Costo", New AccesoDatos.TValue(mRowEncabezado.Item("Costo")))
            mInserta.Into("Regalia_Total", New AccesoDatos.TValue(mRowEncabezado.Item("Total")))
            mInserta.Into("Regalia_Nota_Pie", New AccesoDatos.TValue(mRowEncabezado.Item("Nota_Pie")))
            mInserta.Into("Regalia_Nota_Encabezado", New AccesoDatos.TValue(mRowEncabezado.Item("Nota_Encabezado")))
            ' Several source columns have different names from their targets: Articulos, Cliente,
            ' Costo, Total, Nota_Pie and Nota_Encabezado gain the Regalia_ prefix, and
            ' Factura_Origen goes into Regalia_Origen.
            mInserta.Into("Regalia_Origen", New AccesoDatos.TValue(mRowEncabezado.Item("Factura_Origen")))


            mInserta.Into("Identificacion_Id", New AccesoDatos.TValue(mRowEncabezado.Item("Identificacion_Id")))
            mInserta.Into("Identificacion_Nombre", New AccesoDatos.TValue(mRowEncabezado.Item("Identificacion_Nombre")))

            If Not mInserta.Execute() Then
                ' The generated SQL text is added to the end of the error message, so the failing
                ' statement can be seen in _MsgError.
                _MsgError = "Regalía Encabezado " & mInserta.MSG_Error & mInserta.SQL

                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            _MsgError = "Regalía Encabezado " & ex.Message
            Return False
        End Try
    End Function
End Class
