' Builds and runs queries for one local receipt (boleta) through the shared TQuery/TUnion helpers
' on the connection held by _Transaccion. Results go into the _Data DataSet, with _Eof and
' _MsgError reporting the outcome. ListDetalle_ArticuloLote combines the boleta's lot detail rows
' with the article's other active lots. Lista_Boleta_Local loads the header from _Cols keys and
' then either fills the detail or falls back to the historical search. Existe_Factura checks
' whether an invoice header already exists for a row's keys.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Comunicacion
Imports WELVAVEX.Parametros.Metodos
Imports WELVAVEX.Catalogos
Imports WELVAVEX.CuentasXCobrar
Imports WELVAVEX.Inventario.Metodos
Imports WELVAVEX.MENSAJES
Imports WELVAVEX.Seguridad


Partial Public Class TBoletaLocal
    Inherits TManagerTable

    ''' <summary>
    ''' Lists the lots for the requested article or articles as one union of two row sets, told
    ''' apart by the constant Tipo column. Tipo 2 marks lots already stored in the boleta's lot
    ''' detail, with their real Lote_Cantidad and Detalle_Existente. Tipo 1 marks lots from
    ''' Articulo_Lote, with both of those columns forced to 0. Empresa, Sucursal and Bodega come
    ''' from Param. pBoleta_Id selects the boleta.
    ''' </summary>
    Public Function ListDetalle_ArticuloLote(Param As ParamFilter,
                                             pBoleta_Id As Integer, pEstadoBoletaAplicada As Boolean) As Boolean
        Try

            Dim cmd_Det_Lote As New TQuery(_Transaccion.Conexion)
            Dim cmd_DetArticuloLote As New TQuery(_Transaccion.Conexion)
            Dim cmdLote_Det_Union As New TUnion(_Transaccion.Conexion)

            Dim tablaBodegaDetLote As String = String.Empty

            ' Once the boleta is applied, its lot detail is read from the _Hist table instead of
            ' the working table. Both the join below and the first query use whichever name is
            ' picked here, so the two stay consistent.
            If pEstadoBoletaAplicada Then
                tablaBodegaDetLote = "Boleta_Local_Detalle_Lote_Hist"
            Else
                tablaBodegaDetLote = "Boleta_Local_Detalle_Lote"
            End If

            ' Left-joins the chosen detail table to Articulo_Lote on company, article and lot
            ' number. The join conditions also pin B to this boleta's branch, warehouse and id, so
            ' only this boleta's detail rows can match.
            Dim Join1 As New TJoin(TTipoJoin.Left, tablaBodegaDetLote, "B", True)
            Join1.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Join1.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("B", "Articulo_Id"))
            Join1.Where(New TField("A", "Lote_Numero"), OperadoresFiltros.Igual, New TField("B", "Lote_Numero"))
            Join1.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Join1.Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            Join1.Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            Join1.Where(New TField("B", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pBoleta_Id))

            'Detalle_Lote
            cmd_Det_Lote.Selected(New TField("A", "Emp_Id"))
            cmd_Det_Lote.Selected(New TField("A", "Articulo_Id"))
            cmd_Det_Lote.Selected(New TField("A", "Lote_Numero"))
            ' Lote_Estado is returned as the constant 2 here rather than read from the detail row.
            ' Both union branches must list the same columns in the same order, which is why the
            ' second query mirrors this column list.
            cmd_Det_Lote.Selected(New TValue(2, "Lote_Estado"))
            cmd_Det_Lote.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
            cmd_Det_Lote.Selected(New TField("A", "Usuario_Id"))
            cmd_Det_Lote.Selected(New TValue(2, "Tipo"))
            cmd_Det_Lote.Selected(New TField("A", "Lote_Cantidad"))
            cmd_Det_Lote.Selected(New TField("A", "Detalle_Existente"))
            cmd_Det_Lote.From(New TFrom(tablaBodegaDetLote, "A", True))
            cmd_Det_Lote.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' A non-empty Param.Articulos switches the article filter to an IN set; otherwise only
            ' Param.Articulo is matched. The same choice is repeated in the second query so both
            ' branches cover the same articles.
            If Param.Articulos <> "" Then
                cmd_Det_Lote.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.Articulos))
            Else
                cmd_Det_Lote.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End If
            cmd_Det_Lote.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            cmd_Det_Lote.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(Param.Bodega))
            cmd_Det_Lote.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(pBoleta_Id))

            'Detalle_Articulo_Lote
            cmd_DetArticuloLote.Selected(New TField("A", "Emp_Id"))
            cmd_DetArticuloLote.Selected(New TField("A", "Articulo_Id"))
            cmd_DetArticuloLote.Selected(New TField("A", "Lote_Numero"))
            cmd_DetArticuloLote.Selected(New TField("A", "Lote_Estado"))
            cmd_DetArticuloLote.Selected(New TField("A", "Lote_Fecha_Vencimiento"))
            cmd_DetArticuloLote.Selected(New TField("A", "Lote_Usuario_Modifica"))
            cmd_DetArticuloLote.Selected(New TValue(1, "Tipo"))
            cmd_DetArticuloLote.Selected(New TValue(0, "Lote_Cantidad"))
            cmd_DetArticuloLote.Selected(New TValue(0, "Detalle_Existente"))
            cmd_DetArticuloLote.From(New TFrom("Articulo_Lote", "A", True))
            cmd_DetArticuloLote.From(Join1)
            cmd_DetArticuloLote.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            If Param.Articulos <> "" Then
                cmd_DetArticuloLote.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.En, New TConjunto(Param.Articulos))
            Else
                cmd_DetArticuloLote.Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TValue(Param.Articulo))
            End If
            cmd_DetArticuloLote.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TValue("NULL"))

            ' Only catalog lots whose Lote_Estado is 1 are offered, unlike the detail branch,
            ' which keeps every stored row.
            cmd_DetArticuloLote.Where(New TField("A", "Lote_Estado"), OperadoresFiltros.Igual, New TValue(1))

            cmd_DetArticuloLote.OrdenBy(New TField("A", "Lote_Numero"), TipoOrden.Ascendente)

            ' The detail query is added first and the catalog query second; the union result has
            ' the columns of the first query.
            cmdLote_Det_Union.AddSql(cmd_Det_Lote)
            cmdLote_Det_Union.AddSql(cmd_DetArticuloLote)

            ' On success, _Data is cleared and then holds only the union table. _Eof is True when
            ' the union returned zero rows, and _Cols is reinitialised so later reads see the new
            ' data.
            If cmdLote_Det_Union.Open Then
                _Eof = cmdLote_Det_Union.RowCount <= 0
                Me.Clear()
                _Data.Tables.Add(cmdLote_Det_Union.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Save_Msg(Me, cmdLote_Det_Union.MSG_Error, "List")
                _MsgError = cmdLote_Det_Union.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the header of the boleta identified by _Cols.Emp_Id, Suc_Id, Bodega_Id and Boleta_Id,
    ''' so those must be set before the call. The header carries the supplier name and the order's
    ''' creation date and consignment flag.
    ''' </summary>
    Public Function Lista_Boleta_Local() As Boolean
        Try

            Dim cmd As New TQuery(_Transaccion.Conexion)

            'Construye campos a regresar
            cmd.Selected(New TField("A", "Emp_Id"))
            cmd.Selected(New TField("A", "Suc_Id"))
            cmd.Selected(New TField("A", "Bodega_Id"))
            cmd.Selected(New TField("A", "Boleta_Id"))
            cmd.Selected(New TField("A", "Orden_Id"))
            cmd.Selected(New TField("C", "Orden_Fecha_Crea"))
            cmd.Selected(New TField("C", "Orden_Consignacion"))
            cmd.Selected(New TField("A", "Prov_Id"))
            cmd.Selected(New TField("B", "Prov_Nombre"))
            cmd.Selected(New TField("A", "Agencia_Id"))
            cmd.Selected(New TField("A", "Usuario_Id"))
            cmd.Selected(New TField("A", "Boleta_Fecha"))
            cmd.Selected(New TField("A", "Boleta_Subtotal"))
            cmd.Selected(New TField("A", "Boleta_Descuento"))
            cmd.Selected(New TField("A", "Boleta_Impuesto"))
            cmd.Selected(New TField("A", "Boleta_Gasto"))
            cmd.Selected(New TField("A", "Boleta_Gasto_Externo"))
            cmd.Selected(New TField("A", "Boleta_Gasto_Externo_Prorrateo"))
            cmd.Selected(New TField("A", "Boleta_Total"))
            cmd.Selected(New TField("A", "Boleta_Estado"))
            cmd.Selected(New TField("A", "Boleta_Fecha_Aplica"))
            cmd.Selected(New TField("A", "Boleta_Usuario_Aplica"))
            cmd.Selected(New TField("A", "Boleta_Fecha_Calculo"))
            cmd.Selected(New TField("A", "Boleta_Usuario_Calculo"))
            cmd.Selected(New TField("A", "Boleta_Bonificacion_Monto"))
            cmd.Selected(New TField("A", "Prov_Distribuye"))

            cmd.From(New TFrom("Boleta_Local_Encabezado", "A", True))
            cmd.From(New TFrom("Proveedor", "B", True))
            cmd.From(New TFrom("Orden_Local_Encabezado", "C", True))

            cmd.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cmd.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cmd.Where(New TField("A", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
            cmd.Where(New TField("A", "Boleta_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Boleta_Id))

            ' Proveedor and Orden_Local_Encabezado are joined through WHERE equalities, which
            ' behaves as an inner join. A header whose supplier or order row is missing therefore
            ' returns no rows and takes the historical branch below.
            cmd.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmd.Where(New TField("B", "Prov_Id"), OperadoresFiltros.Igual, New TField("A", "Prov_Id"))

            cmd.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cmd.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            cmd.Where(New TField("C", "Orden_Id"), OperadoresFiltros.Igual, New TField("A", "Orden_Id"))

            'Ejecuta comando
            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    _Eof = False
                    Me.Clear()
                    ' The header table is named "Encabezado" before it is added, and the detail is
                    ' filled only after it is in _Data.
                    cmd.Data.TableName = "Encabezado"
                    _Data.Tables.Add(cmd.Data)
                    Llenar_Boleta_Local_Detalle(False)
                    Return True
                Else
                    ' With zero rows, the result is whatever the historical search returns. In
                    ' that case _Data is not cleared here.
                    Return Buscar_Boleta_Local_Historico()
                End If
            Else
                Save_Msg(Me, cmd.MSG_Error, "Lista_Boleta_Local")
                _MsgError = cmd.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True when Boleta_Local_Fact_Enc has at least one row matching pRow's Emp_Id, Suc_Id,
    ''' Bodega_Id, Boleta_Id and Factura_Id. pRow must contain all five columns.
    ''' </summary>
    Private Function Existe_Factura(pRow As DataRow) As Boolean
        Dim Resultado As Boolean = False
        Try
            Dim cmd As New TQuery(_Transaccion.Conexion)
            cmd.Selected(New TAsterisco())
            cmd.From(New TFrom("Boleta_Local_Fact_Enc", "A", True))
            cmd.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pRow("Emp_Id")))
            cmd.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pRow("Suc_Id")))
            cmd.Where(New TField("Bodega_Id"), OperadoresFiltros.Igual, New TValue(pRow("Bodega_Id")))
            cmd.Where(New TField("Boleta_Id"), OperadoresFiltros.Igual, New TValue(pRow("Boleta_Id")))
            cmd.Where(New TField("Factura_Id"), OperadoresFiltros.Igual, New TValue(pRow("Factura_Id")))

            ' If Open fails without throwing, the result stays False and no message is recorded.
            ' Only an exception fills _MsgError.
            If cmd.Open Then
                If cmd.RowCount > 0 Then
                    Resultado = True
                Else
                    Resultado = False
                End If
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Resultado = False
        End Try
        Return Resultado
    End Function

End Class
