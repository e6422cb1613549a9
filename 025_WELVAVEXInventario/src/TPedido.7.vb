' Handles order headers for inventory: automatic picking of pending orders, two checks of an
' order's detail lines against per-article limits and CEDI warehouse stock, loading a header row
' into column fields, and choosing the next order number. The methods share _Data, _Cols,
' _MsgError and _Eof. Both validations read the order key from the "Encabezado" table in _Data and
' then put their result rows into _Data under that same table name, so the header must be loaded
' before either check is called. Errors are logged through Save_Msg and reported by a False return
' with _MsgError set.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Seguridad
Imports WELVAVEX.MENSAJES
Partial Public Class TPedido
    Inherits TManagerTable

#Region "Columnas de la tabla Pedido_Encabezado"

#End Region

    ''' <summary>
    ''' Lists pending orders from 1900-01-01 up to now, then tries to send each approved ("AP")
    ''' order to its picking list, recording pUsuario_Id as the preparer. The first order that fails
    ''' to dispatch stops the loop; its _MsgError is logged and the method returns False.
    ''' </summary>
    Public Function Picking_Automatico(ByVal pUsuario_Id As Integer) As Boolean
        Try
            If Not Me.ListaPedidosPendientes(CDate("1900-01-01"), Now(), -1) Then Return False

            For Each dat As DataRow In _Data.Tables(0).Rows

                ' A row is skipped when its Suc_Id equals the current _Cols.CEDI_Id. That field
                ' holds whatever the last loaded order left there, so the skip depends on the
                ' order already processed.
                If Not _Cols.CEDI_Id = dat.Item("Suc_Id") Then
                    _Cols.Suc_Id = dat.Item("Suc_Id")
                    _Cols.Pedido_Id = dat.Item("Pedido")
                Else
                    Continue For
                End If

                ' The status and preparer are checked only when the order keyed by Suc_Id and
                ' Pedido_Id is found.
                If Me.ListKey() Then
                    If _Cols.Estado = "AP" Then
                        _Cols.Usuario_Prepara = pUsuario_Id
                        If Not Despacho_PickingList() Then

                            Throw New Exception(_MsgError)

                        End If
                    End If
                End If

            Next

            Picking_Automatico = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "Picking_Automatico")
            Picking_Automatico = False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when at least one article breaks its maximum, and False when none does ("No hay
    ''' datos") or the query fails. _Cols.Bodega_Cedi is not read from the header here, so it must
    ''' already hold the CEDI warehouse to filter on.
    ''' </summary>
    Public Function ValidarMaximoXArticulo() As Boolean
        Try
            Dim dRow As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = dRow.Item("Emp_Id")
            _Cols.Suc_Id = dRow.Item("Suc_Id")
            _Cols.CEDI_Id = dRow.Item("CEDI_Id")
            _Cols.Pedido_Id = dRow.Item("Pedido_Id")

            Dim Join_AxC As New TJoin(TTipoJoin.Inner, "Articulo_x_Compra ", "B", True)
            Join_AxC.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join_AxC.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TField("B", "Suc_Id"))
            Join_AxC.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' The maximum is AxC_Rotacion_Maximo taken as-is when AxC_Rotacion_Dias is 0, and
            ' otherwise AxC_Rotacion_Maximo times AxC_Promedio_Diario. For example, with 5
            ' rotation days, a maximum of 3 and a daily average of 10, the limit is 30.
            Dim Case_Maximo As New TCase(New TField("AxC_Rotacion_Dias"), New TField("", "AxC_Rotacion_Maximo * AxC_Promedio_Diario"), "[Máximo]")
            Case_Maximo.AddWhen(New TValue(0), New TField("", "AxC_Rotacion_Maximo"))

            Dim Convert_Max As New TCast(Case_Maximo, TypeField.Float)


            ' Stock plus transit plus the ordered quantity, rounded to a whole number for the
            ' message. The ISNUMERIC guard turns a NULL sum into 0.
            Dim Cast_Cantidad_Existencia As New TField("CONVERT(NUMERIC(16, 0), CAST(CASE WHEN ISNUMERIC(AxC_Existencia_Total + AxC_Transito + Detalle_Cantidad) = 1 THEN AxC_Existencia_Total + AxC_Transito + Detalle_Cantidad ELSE 0 END AS FLOAT))")

            Dim Query_Validar_Maximo As New TQuery(_Transaccion.Conexion)
            Query_Validar_Maximo.Selected(New TField("A", "Articulo_Id", "Articulo"))

            Query_Validar_Maximo.Selected(New TConcat(New TValue("La suma de las existencias más la cantidad pedida es de"), New TConcat(New TCast(Cast_Cantidad_Existencia, TypeField.Varchar), New TConcat(New TValue("y supera el parámetro máximo el cual es de"), New TConcat(New TCast(Convert_Max, TypeField.Varchar), New TValue(""), " "), " "), " "), "Descripcion_Error", " "))
            Query_Validar_Maximo.From(New TFrom("Pedido_Detalle", "A", True))
            Query_Validar_Maximo.From(Join_AxC)
            Query_Validar_Maximo.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Query_Validar_Maximo.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Query_Validar_Maximo.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Query_Validar_Maximo.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Cedi))
            ' The SQL CASE text is split around the Igual operator, which supplies the "=" in
            ' "AxC_Rotacion_Dias = 0". The filter keeps only lines whose total exceeds the limit.
            ' For example, 40 in stock, 10 in transit and 20 ordered gives 70, which is over a
            ' limit of 60, so the line is returned.
            Query_Validar_Maximo.Where(New TField("", "AxC_Existencia_Total + AxC_Transito + Detalle_Cantidad > case when AxC_Rotacion_Dias "),
                                       OperadoresFiltros.Igual, New TField(" 0 then AxC_Rotacion_Maximo else AxC_Rotacion_Maximo * AxC_Promedio_Diario end"))

            If Query_Validar_Maximo.Open() Then

                ' On success _Cols is reset. Callers then read the flagged articles and their
                ' messages from the new Encabezado table.
                If Query_Validar_Maximo.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    Query_Validar_Maximo.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Query_Validar_Maximo.Data)
                    _MsgError = ""
                    _Cols.Initialize()
                    ValidarMaximoXArticulo = True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    ValidarMaximoXArticulo = False
                End If

            Else
                Call Save_Msg(Me, Query_Validar_Maximo.MSG_Error, "ValidarMaximoXArticulo")
                _MsgError = Query_Validar_Maximo.MSG_Error
                ValidarMaximoXArticulo = False
            End If
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            ValidarMaximoXArticulo = False
        End Try


    End Function

    ''' <summary>
    ''' Runs Modify first and stops if it fails. It then lists each detail line that asks for more
    ''' than the CEDI has free. Once the query opens it returns True even if no rows match, so
    ''' callers must check the row count of Encabezado to learn whether any article is short.
    ''' </summary>
    Public Function ValidarDisponibleCEDI() As Boolean

        Try
            If Not Modify() Then Return False

            Dim dRow As DataRow = _Data.Tables("Encabezado").Rows(0)

            _Cols.Emp_Id = dRow.Item("Emp_Id")
            _Cols.Suc_Id = dRow.Item("Suc_Id")
            _Cols.CEDI_Id = dRow.Item("CEDI_Id")
            _Cols.Pedido_Id = dRow.Item("Pedido_Id")
            _Cols.Bodega_Cedi = dRow.Item("Bodega_CEDI")

            ' Articulo_x_Bodega is joined only on company and article. Its branch and warehouse
            ' are restricted to the CEDI later, in the WHERE filters.
            Dim Join_AxB As New TJoin(TTipoJoin.Inner, "Articulo_x_Bodega", "B", True)
            Join_AxB.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join_AxB.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))

            ' Adds up the queued committed quantity per article for the CEDI's branch and
            ' warehouse, so stock already promised in the queue counts against this order.
            Dim Col_Cantidad_Cola As TQuery = New TQuery(_Transaccion.Conexion())
            Col_Cantidad_Cola.From(New TFrom("Inv_Cola_Comprometido", "C", True))
            Col_Cantidad_Cola.Selected(New TField("C", "Articulo_Id", "Articulo_Id"))
            Col_Cantidad_Cola.Selected(New TSum(New TField("C", "Cola_Cantidad", "Cola_Cantidad"), "Cola_Cantidad"))
            Col_Cantidad_Cola.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Col_Cantidad_Cola.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Col_Cantidad_Cola.Where(New TField("C", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Cedi))
            Col_Cantidad_Cola.GroupBy("C", "Articulo_Id")

            ' This is a left join, so articles with nothing in the queue still appear, with a NULL
            ' Cola_Cantidad.
            Dim Join_Col As New TJoin(TTipoJoin.Left, Col_Cantidad_Cola, "C")
            Join_Col.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("C", "Articulo_Id"))

            Dim Validar_Disponible As TQuery = New TQuery(_Transaccion.Conexion())
            Validar_Disponible.Selected(New TField("A", "Articulo_Id", "Articulo"))
            Validar_Disponible.Selected(New TConcat(New TValue("El artículo:"), New TConcat(New TField("A", "Articulo_Id"), New TValue(", sobrepasa la existencia del CEDI."), " "), "Descripcion_Error", " "))

            Validar_Disponible.Selected(New TField("C", "Cola_Cantidad", "Cola_Cantidad"))
            Validar_Disponible.From(New TFrom("Pedido_Detalle", "A", True))
            Validar_Disponible.From(Join_AxB)
            Validar_Disponible.From(Join_Col)
            Validar_Disponible.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Validar_Disponible.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Validar_Disponible.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            Validar_Disponible.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            Validar_Disponible.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Cedi))

            ' Available stock is existence minus committed. For example, 100 minus 30 leaves 70
            ' free; an order for 50 plus 25 in the queue needs 75, so the line is flagged. IsNull
            ' treats a missing queue total as 0.
            Validar_Disponible.Where(New TField("", "AxB_Existencia - AxB_Comprometido"), OperadoresFiltros.Menor, New TField("", "A.Detalle_Cantidad + IsNull(C.Cola_Cantidad,0)"))

            If Validar_Disponible.Open() Then
                _Eof = False
                Me.Clear()
                Validar_Disponible.Data.TableName = "Encabezado"
                _Data.Tables.Add(Validar_Disponible.Data)
                _MsgError = ""
                _Cols.Initialize()
            Else
                ' A failed query is thrown so the single catch block logs it and returns False.
                Throw New Exception(Validar_Disponible.MSG_Error)
            End If

            ValidarDisponibleCEDI = True
        Catch ex As Exception
            Call Save_Msg(Me, ex.Message, "ValidarDisponibleCEDI")
            _MsgError = ex.Message
            ValidarDisponibleCEDI = False
        End Try

    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into _Cols field by field. Initialize runs
    ''' first so that no value from an earlier record survives.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()

        Dim dRow As DataRow = _Data.Tables(0).Rows(0)

        _Cols.Emp_Id = dRow.Item("Emp_Id")
        _Cols.Suc_Id = dRow.Item("Suc_Id")
        _Cols.Tipo = dRow.Item("Pedido_Tipo")
        _Cols.PreFactura = dRow.Item("Pedido_Prefactura")
        _Cols.Pedido_Id = dRow.Item("Pedido_Id")
        _Cols.CEDI_Id = dRow.Item("CEDI_Id")
        _Cols.Bodega_Cedi = dRow.Item("Bodega_Cedi")
        _Cols.Costo_Bruto = dRow.Item("Pedido_Costo_Bruto")
        _Cols.Descuento = dRow.Item("Pedido_Descuento")
        _Cols.Impuesto = dRow.Item("Pedido_Impuesto")
        _Cols.Costo_Neto = dRow.Item("Pedido_Costo_Neto")
        _Cols.Estado = dRow.Item("Pedido_Estado")

        'Auditorias

        _Cols.Usuario_Crea = dRow.Item("Pedido_Usuario_Crea")
        _Cols.Fecha_Crea = dRow.Item("Pedido_Fecha_Crea")

        _Cols.Fecha_Aplica = dRow.Item("Pedido_Fecha_Aplica")
        _Cols.Usuario_Aplica = dRow.Item("Pedido_Usuario_Aplica")

        _Cols.Fecha_Anula = dRow.Item("Pedido_Fecha_Anula")
        _Cols.Usuario_Anula = dRow.Item("Pedido_Usuario_Anula")

        _Cols.Fecha_Prepara = dRow.Item("Pedido_Fecha_Prepara")
        _Cols.Usuario_Prepara = dRow.Item("Pedido_Usuario_Prepara")

        _Cols.Lineas = dRow.Item("Pedido_Lineas")
        _Cols.Cantidad = dRow.Item("Pedido_Cantidad")
        _Cols.Costo_Neto_Dolar = dRow.Item("Pedido_Costo_Neto_Dolar")
        _Cols.Observacion = dRow.Item("Pedido_Observacion")
        _Cols.Sugerido = dRow.Item("Pedido_Sugerido")

        'Se controla el pvd
        _Cols.Tipo_PVD = dRow.Item("Tipo_PVD")

        _Cols.Saldo_CEDI = dRow.Item("Pedido_Saldo_CEDI")
        _Cols.Estado_Interfaz = dRow.Item("Pedido_Estado_Interfaz")
        _Cols.TipoArticulo_Id = dRow.Item("Tipo_Articulo_Id")
        dRow = Nothing
    End Sub

    ''' <summary>
    ''' Takes the highest Pedido_Id for the company and branch from both the current table and the
    ''' history table and adds 1. For example, if the current maximum is 120 and the history maximum
    ''' is 150, the result is 151. When both tables are empty or their queries fail, it returns 1.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim nextNumber As Long = 1
        Dim tmp As New TQuery(_Transaccion.Conexion())

        tmp.Selected(New TMax(New TField("A", "Pedido_Id"), "Maximo"))
        tmp.From(New TFrom("Pedido_Encabezado", "A", True))
        tmp.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        tmp.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        If tmp.Open Then
            If Not IsDBNull(tmp.Data.Rows(0).Item("Maximo")) Then nextNumber = tmp.Data.Rows(0).Item("Maximo") + 1
        End If
        ' Clear resets the query so the history lookup does not inherit the first query's table or
        ' filters.
        tmp.Clear()

        tmp.Selected(New TMax(New TField("A", "Pedido_Id"), "Maximo"))
        tmp.From(New TFrom("Pedido_Encabezado_Historico", "A", True))
        tmp.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        tmp.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
        If tmp.Open Then
            If Not IsDBNull(tmp.Data.Rows(0).Item("Maximo")) Then
                ' The history maximum is used only when it is larger, so numbers already moved to
                ' history are not issued again.
                If nextNumber < tmp.Data.Rows(0).Item("Maximo") + 1 Then nextNumber = tmp.Data.Rows(0).Item("Maximo") + 1
            End If
        End If

        Return nextNumber
    End Function

End Class
