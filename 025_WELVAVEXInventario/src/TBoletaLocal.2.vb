' Loads, checks and updates local boleta records through query objects built on the connection of
' the shared _Transaccion. Most filters take their key from _Cols, and results are stored as
' tables in _Data. ListKey joins the header to its provider and local order, then fills the
' detail, lot and invoice tables in turn. It falls back to BuscarEnHistorico when the current
' header table has no match. Failures are logged through MENSAJES.Save_Msg, and the message is
' kept in _MsgError. Callers get False or an empty string rather than an exception.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Deletes the article's discounts, then its taxes, then its detail row, stopping at the first
    ''' helper that returns False. No transaction is opened here, so any grouping of the three
    ''' deletes as one unit depends on the caller.
    ''' </summary>
    Public Function Remove_Linea(ByVal Articulo_Id As String) As Boolean
        Try
            If Not Borrar_Descuentos_Linea(Articulo_Id) Then
                ' The helper's own _MsgError is rethrown so the catch block logs it and stores the
                ' same text back.
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_Impuestos_Linea(Articulo_Id) Then
                Throw New Exception(_MsgError)
            End If

            If Not Borrar_Detalle_Linea(Articulo_Id) Then
                Throw New Exception(_MsgError)
            End If

            Return True
        Catch ex As Exception
            ' The message is logged under the exception's source and kept in _MsgError so callers
            ' that only see False can read the reason.
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Filters by the company, branch, warehouse and boleta key in _Cols. Provider B and order C
    ''' are joined through plain equality conditions. A header whose provider or local order has no
    ''' matching row yields zero rows, and the method then searches the history instead.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Bodega_Id"))
            Sql.Selected(New TField("A", "Boleta_Id"))
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("C", "Orden_Fecha_Crea"))
            Sql.Selected(New TField("C", "Orden_Consignacion"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.Selected(New TField("B", "Prov_Nombre"))
            Sql.Selected(New TField("A", "Agencia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Boleta_Fecha"))
            Sql.Selected(New TField("A", "Boleta_Subtotal"))
            Sql.Selected(New TField("A", "Boleta_Descuento"))
            Sql.Selected(New TField("A", "Boleta_Impuesto"))
            Sql.Selected(New TField("A", "Boleta_Gasto"))
            Sql.Selected(New TField("A", "Boleta_Gasto_Externo"))
            Sql.Selected(New TField("A", "Boleta_Gasto_Externo_Prorrateo"))
            Sql.Selected(New TField("A", "Boleta_Total"))
            Sql.Selected(New TField("A", "Boleta_Estado"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Sql.Selected(New TField("A", "Prov_Distribuye"))

            ' Aliases A, B and C here must match the aliases used in the selected fields and the
            ' conditions below.
            Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            Sql.From(New TFrom("Proveedor", "B", True))
            Sql.From(New TFrom("Orden_Local_Encabezado", "C", True))

            'Condiciones del encabezado
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Sql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))
            ' These conditions act as inner joins, linking B by company and provider and C by
            ' company, branch and order.
            Sql.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))
            Sql.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Sql.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Sql.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            ' With rows found, _Data is rebuilt in a fixed order: header, detail, lot detail, then
            ' invoices. The first loader that fails ends the method with False, leaving the tables
            ' already added in place.
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Me._Eof = False
                    Me.Clear()

                    ' The header table is given the name "Encabezado" so it can be found by name
                    ' alongside the detail tables added next; List does not name its table.
                    Sql.Data.TableName = "Encabezado"
                    Me._Data.Tables.Add(Sql.Data)

                    If Not LlenarDetalleBoletaLocal(False) Then
                        Return False
                    End If

                    If Not LlenarDetalleBoletaLocalLote(False) Then
                        Return False
                    End If

                    ' The result of the invoice loader becomes the result of ListKey, since it is
                    ' the last step.
                    Return LlenarFacturasBoletaLocal(False)
                Else
                    ' Zero rows returns whatever BuscarEnHistorico returns; _Eof is not changed on
                    ' this path.
                    Return BuscarEnHistorico() 'Buscamos en el historico
                End If
            Else
                ' A failed Open is logged with "ListKey" as its source rather than an exception
                ' source.
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "ListKey")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Reads only header columns, with no joins, using the four key columns in _Cols; Param is not
    ''' used in the filter. The table is added even when empty, so success with no data gives True
    ''' with _Eof set.
    ''' </summary>
    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Try
            Dim Sql As New TQuery(_Transaccion.Conexion)

            Sql.Selected(New TField("A", "Emp_Id"))
            Sql.Selected(New TField("A", "Suc_Id"))
            Sql.Selected(New TField("A", "Bodega_Id"))
            Sql.Selected(New TField("A", "Boleta_Id"))
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("A", "Prov_Id"))
            Sql.Selected(New TField("A", "Agencia_Id"))
            Sql.Selected(New TField("A", "Usuario_Id"))
            Sql.Selected(New TField("A", "Boleta_Fecha"))
            Sql.Selected(New TField("A", "Boleta_Subtotal"))
            Sql.Selected(New TField("A", "Boleta_Descuento"))
            Sql.Selected(New TField("A", "Boleta_Impuesto"))
            Sql.Selected(New TField("A", "Boleta_Total"))
            Sql.Selected(New TField("A", "Boleta_Estado"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            Sql.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            Sql.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            Sql.Selected(New TField("A", "Prov_Distribuye"))

            Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))

            'Condiciones del encabezado
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Sql.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            Sql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            If Sql.Open Then
                ' Example: RowCount 0 gives _Eof = True, yet the method still clears, adds the
                ' empty table and returns True.
                Me._Eof = (Sql.RowCount <= 0)

                Me.Clear()
                Me._Data.Tables.Add(Sql.Data)
                Me._MsgError = ""

                ' _Cols.Initialize runs only after the filters above have read the key values from
                ' _Cols.
                _Cols.Initialize()

                Return True
            Else
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "List")
                Me._MsgError = Sql.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' An _Cols.Estado of "TO" lists every state in the date range; any other value filters by that
    ''' state. The Try only catches exceptions that escape the two helpers.
    ''' </summary>
    Public Function ListXFechas(ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date) As Boolean
        Try
            If _Cols.Estado <> "TO" Then
                Return Lista_X_Estado(pFecha_Inicial, pFecha_Final)
            Else
                Return Listar_Todos_Estados(pFecha_Inicial, pFecha_Final)
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' True means at least one header in the current table uses this order for the company and
    ''' branch, whatever its warehouse or boleta. False means either no row was found or the query
    ''' failed; only the failure sets _MsgError.
    ''' </summary>
    Public Function Existe_OrdenLocal_En_BoletaLocal(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pOrden_Id As Integer) As Boolean
        Try
            Dim Sql As New TQuery(Me._Transaccion.Conexion)
            '
            Sql.Selected(New TField("A", "Orden_Id"))
            Sql.Selected(New TField("A", "Boleta_Id"))
            Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            'Condiciones del encabezado
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            Sql.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            '
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return True
                End If
            Else
                ' A failed Open is turned into an exception so the catch block logs it and returns
                ' False.
                Throw New Exception(Sql.MSG_Error)
            End If
            '
            Return False
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Retorna el estado de la boleta
    ''' </summary>
    Public Function Obtiene_Estado(ByVal pEmp_id As Integer, ByVal pSuc_id As Integer, ByVal pId As Integer) As String
        ' The current table is searched first, then Boleta_Local_Encabezado_Hist. An empty string
        ' means no row was found in either, or a query failed.
        Try

            Dim Sql As New TQuery(Me._Transaccion.Conexion)

            Sql.Selected(New TField("A", "Boleta_Estado"))
            Sql.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            Sql.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
            Sql.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
            Sql.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pId))
            If Sql.Open Then
                If Sql.RowCount > 0 Then
                    Return CStr(Sql.Data.Rows(0)("Boleta_Estado"))
                Else
                    'Buscamos en el Historico
                    Dim Sqlc As New TQuery(Me._Transaccion.Conexion)

                    Sqlc.Selected(New TField("A", "Boleta_Estado"))
                    Sqlc.From(New TFrom("Boleta_Local_Encabezado_Hist", "A", True))
                    Sqlc.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_id))
                    Sqlc.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_id))
                    Sqlc.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pId))
                    ' AndAlso skips RowCount when the history query fails to open. That failure
                    ' returns an empty string without being logged, unlike the first query.
                    If Sqlc.Open AndAlso Sqlc.RowCount > 0 Then
                        Return CStr(Sqlc.Data.Rows(0)("Boleta_Estado"))
                    Else
                        Return String.Empty
                    End If
                End If
            Else
                ' Only a failure of the first query is logged here, under the source
                ' "Obtiene_Estado".
                MENSAJES.Save_Msg(Me, Sql.MSG_Error, "Obtiene_Estado")
                Me._MsgError = Sql.MSG_Error
                Return String.Empty
            End If
        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Same selection as ListXFechas, with the provider id passed on to whichever helper is chosen.
    ''' </summary>
    Public Function ListXFechasProveedor(ByVal pFecha_Inicial As Date, ByVal pFecha_Final As Date, ByVal pProveedor As Integer) As Boolean
        Try
            If _Cols.Estado <> "TO" Then
                Return Lista_X_Estado_Proveedor(pFecha_Inicial, pFecha_Final, pProveedor)
            Else
                Return Listar_Todos_Estados_Proveedor(pFecha_Inicial, pFecha_Final, pProveedor)
            End If

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Runs Modificar_Facturas inside its own transaction. A False result is turned into an
    ''' exception, and so is a Commit error. Both lead to RollBack and a False return with the
    ''' message in _MsgError, without a call to MENSAJES.
    ''' </summary>
    Public Function Actualizar_Fecha_Facturas() As Boolean
        Dim mbRet As Boolean = True
        Try
            _Transaccion.BeginTransaction()

            If Not Modificar_Facturas() Then
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

        Catch ex As Exception
            mbRet = False
            _MsgError = ex.Message
            _Transaccion.RollBack()
        End Try

        Return mbRet
    End Function
    ''' <summary>
    ''' A missing "FacturasProveedor" table is treated as nothing to update and returns True. Rows
    ''' for which Existe_Factura is False are skipped without notice. No transaction is opened here,
    ''' so updates done before a failing row have already been executed when False is returned.
    ''' </summary>
    Public Function Modificar_Facturas_Datos_Proveedor() As Boolean
        Try
            Dim dr As DataRow
            ' One TUpdate object is reused for every row, which is why it is cleared after each
            ' successful execution.
            Dim Sql_Update As New TUpdate(Me._Transaccion.Conexion)

            If Not _Data.Tables.Contains("FacturasProveedor") Then
                Return True
            End If

            For Each dr In _Data.Tables("FacturasProveedor").Rows
                If Existe_Factura(dr) Then
                    ' The target table is assigned on every pass, after the previous row's Clear.
                    Sql_Update.Table = "Boleta_Local_Fact_Enc"

                    'Llenamos los campos
                    Sql_Update.SetValue("Prov_Fecha", New TValue(dr.Item("Prov_Fecha")))
                    Sql_Update.SetValue("Prov_Subtotal_Gravado", New TValue(dr.Item("Prov_Subtotal_Gravado")))
                    Sql_Update.SetValue("Prov_Subtotal_Exento", New TValue(dr.Item("Prov_Subtotal_Exento")))
                    Sql_Update.SetValue("Prov_Descuento_Gravado", New TValue(dr.Item("Prov_Descuento_Gravado")))
                    Sql_Update.SetValue("Prov_Descuento_Exento", New TValue(dr.Item("Prov_Descuento_Exento")))
                    Sql_Update.SetValue("Prov_Impuesto", New TValue(dr.Item("Prov_Impuesto")))
                    Sql_Update.SetValue("Prov_Total", New TValue(dr.Item("Prov_Total")))


                    ' Condiciones del encabezado
                    Sql_Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Emp_Id")))
                    Sql_Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Suc_Id")))
                    Sql_Update.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Bodega_Id")))
                    Sql_Update.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Boleta_Id")))
                    Sql_Update.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(dr.Item("Factura_Id")))

                    'Ejecutamos la modificacion
                    If Sql_Update.Execute Then
                        ' Clearing after each success means the next row starts from an empty set
                        ' of values and conditions instead of adding to the previous row's.
                        Sql_Update.Clear() 'Limpiamos la consulta
                    Else
                        ' The first failed update is logged and ends the loop; later rows are not
                        ' attempted.
                        MENSAJES.Save_Msg(Me, Sql_Update.MSG_Error, "Modificar_Facturas_Datos_Proveedor")
                        Me._MsgError = Sql_Update.MSG_Error
                        Return False
                    End If
                End If
            Next

            Return True

        Catch ex As Exception
            MENSAJES.Save_Msg(Me, ex.Message, ex.Source)
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
