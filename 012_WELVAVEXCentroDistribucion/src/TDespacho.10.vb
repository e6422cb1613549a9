' Reads a warehouse dispatch's detail lines, its lots and a pre-invoice's accumulated coupon
' count, and checks that upcoming invoice numbers are free. Each query is built with TQuery on the
' current transaction's connection and filtered by the company, branch, CEDI, order and sub-order
' keys held in _Cols. Loaded rows go into the shared _Data DataSet as named tables (Detalle,
' Detalle_Lote), which callers read after a method returns True. Query failures are logged through
' MENSAJES, stored in _MsgError and reported as False, while the invoice-number check reports a
' clash by throwing.
Imports System.Data.SqlClient
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.Inventario
Imports WELVAVEX.Facturacion
Imports System.ServiceModel
Imports WELVAVEX.FacturacionElectronica
Imports Welvavex.Parametros


Partial Public Class TDespacho
    Inherits TManagerTable



    ''' <summary>
    ''' Reads the coupon count stored for the pre-invoice under the current company and branch,
    ''' using only the first row if several match. True means only that the query ran, so True with
    ''' a count of 0 can mean no row exists. When Open fails, the ByRef count is left untouched and
    ''' _MsgError holds the reason. A null count makes CInt throw, which the Catch turns into False.
    ''' </summary>
    Private Function Prefacura_Cupones_Acumulados(pPreFactura_id As Long, ByRef pCantidadCupones As Integer) As Boolean
        Try

            Dim cQuery As New TQuery(_Transaccion.Conexion)
            cQuery.Selected(New TField("Promocion_Cant_Cupones"))
            cQuery.From(New TFrom("PV_Prefactura_Patrocinador", True))
            cQuery.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cQuery.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cQuery.Where(New TField("Prefactura_Id"), OperadoresFiltros.Igual, New TValue(pPreFactura_id))

            If cQuery.Open Then
                If cQuery.RowCount > 0 Then
                    pCantidadCupones = CInt(cQuery.Data.Rows(0).Item("Promocion_Cant_Cupones"))
                Else
                    pCantidadCupones = 0
                End If

                Return True
            Else
                ' An open failure is logged with the method name as its source, while the Catch
                ' below uses the exception's own Source.
                MENSAJES.Metodos.Save_Msg(Me, cQuery.MSG_Error, "Prefacura_Cupones_Acumulados")
                _MsgError = cQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The range is inclusive at both ends, so it checks pNumFacturas numbers after the
    ''' register's current one. For example, Factura = 100 and pNumFacturas = 2 checks 101 and
    ''' 102. It stops at the first number already used by throwing, and nothing is returned when all
    ''' are free.
    ''' </summary>
    Private Sub verificarNumerosFactura(pNumFacturas As Integer)
        ' If pNumFacturas is zero or negative, the upper bound falls below the start and the loop
        ' never runs, so nothing is checked. The exception is not caught here and reaches the
        ' caller.
        For cont = _Caja.Col.Factura + 1 To _Caja.Col.Factura + pNumFacturas
            If _Caja.ExistsTicketFactura(cont) Then
                Throw New Exception("La factura número " & CStr(cont) & " ya existe")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the dispatch lines for the picking view into the Detalle table, adding each article's
    ''' bin position and principal image path, sorted by aisle, column and row. Both extra sources
    ''' are left joins, so lines with no image or no row in the CEDI warehouse still appear, with
    ''' empty strings from IsNull. Ordering uses the raw position columns, so lines without a
    ''' location sort on nulls rather than on the empty strings they show.
    ''' </summary>
    Private Function Obtener_Detalle_Despacho_PickingWeb(pEstado As String) As Boolean
        Try

            'Consulto la URL de la imagen
            Dim JoinImage As New TJoin(TTipoJoin.Left, "Articulo_Imagenes", "I", True)
            JoinImage.Where(New TField("I", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            JoinImage.Where(New TField("I", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            ' Nothing else narrows this join, so an article with several images flagged principal
            ' would have its line repeated once per image.
            JoinImage.Where(New TField("I", "Imagen_Principal"), OperadoresFiltros.Igual, New TValue(1))


            ' The location is looked up by matching Articulo_x_Bodega.Suc_Id to the line's CEDI_Id
            ' and its warehouse to _Cols.Bodega_CEDI, so positions come from the distribution
            ' centre's warehouse.
            Dim JoinUbicacion As New TJoin(TTipoJoin.Left, "Articulo_x_Bodega", "E", True)
            JoinUbicacion.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual,
                                New TField("A", "Emp_Id"))
            JoinUbicacion.Where(New TField("E", "Suc_Id"), OperadoresFiltros.Igual,
                                New TField("A", "CEDI_Id"))
            JoinUbicacion.Where(New TField("E", "Bodega_Id"), OperadoresFiltros.Igual,
                                New TValue(_Cols.Bodega_CEDI))
            JoinUbicacion.Where(New TField("E", "Articulo_Id"), OperadoresFiltros.Igual,
                                New TField("A", "Articulo_Id"))

            Dim cQuery As New TQuery(_Transaccion.Conexion)


            cQuery.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            cQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            cQuery.Selected(New TField("A", "Detalle_Id", "Detalle_Id"))
            cQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            cQuery.Selected(New TField("B", "Articulo_Codigo_Principal", "Equivalente"))
            cQuery.Selected(New TField("B", "Articulo_Factor_Unidades", "Factor"))
            cQuery.Selected(New TField("B", "Articulo_Aplica_Lote"))
            cQuery.Selected(New TField("B", "Articulo_Vence"))
            cQuery.Selected(New TField("B", "Articulo_Dias_Vence"))
            cQuery.Selected(New TField("B", "Articulo_Decimales"))
            ' Empaques is a constant 0 cast to float, giving the DataTable a numeric column that
            ' holds zero for every line.
            cQuery.Selected(New TCast(New TValue(0), TypeField.Float, "Empaques"))
            cQuery.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Pedida"))


            ' Auditada is the picked quantity in either state. Only Bultos differs: it is forced
            ' to 1 for state PK and read from the stored Detalle_Bulto otherwise.
            If pEstado = "PK" Then
                cQuery.Selected(New TField("A", "Detalle_Cantidad_Picking", "Auditada"))
                cQuery.Selected(New TValue(1, "Bultos"))
            Else
                cQuery.Selected(New TField("A", "Detalle_Cantidad_Picking", "Auditada"))
                cQuery.Selected(New TField("A", "Detalle_Bulto", "Bultos"))
            End If
            ' The picked quantity is also returned under its own column name, and
            ' Articulo_Decimales appears both unaliased and as Decimales, so each row carries both
            ' names.
            cQuery.Selected(New TField("A", "Detalle_Cantidad_Picking"))
            cQuery.Selected(New TField("B", "Articulo_Decimales", "Decimales"))

            'Datos extra
            cQuery.Selected(New TIsNull(New TField("E", "AxB_Posicion_A1", "Pasillo"), New TValue(""), "Pasillo"))
            cQuery.Selected(New TIsNull(New TField("E", "AxB_Posicion_A2", "Columna"), New TValue(""), "Columna"))
            cQuery.Selected(New TIsNull(New TField("E", "AxB_Posicion_A3", "Fila"), New TValue(""), "Fila"))
            cQuery.Selected(New TIsNull(New TField("I", "Imagen_Path", "Imagen_Url"), New TValue(""), "Imagen_Url"))
            cQuery.Selected(New TField("A", "Detalle_Cantidad_Picking_Cero", "Picking_Cero"))


            cQuery.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            cQuery.From(JoinImage)
            cQuery.From(JoinUbicacion)
            ' Articulo is joined only through the Emp_Id and Articulo_Id conditions in the Where
            ' below.
            cQuery.From(New TFrom("Articulo", "B", True))

            ' These five keys from _Cols pick out the lines of one dispatch.
            cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            cQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            cQuery.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))

            cQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))
            cQuery.OrdenBy("E", "AxB_Posicion_A1", TipoOrden.Ascendente)
            cQuery.OrdenBy("E", "AxB_Posicion_A2", TipoOrden.Ascendente)
            cQuery.OrdenBy("E", "AxB_Posicion_A3", TipoOrden.Ascendente)

            ' A DataSet rejects a second table named Detalle, so this method and
            ' Obtener_Detalle_Despacho cannot both load into the same _Data; the exception would
            ' reach the Catch and return False. The lot table is added only when
            ' Consultar_Despacho_Detalle_Lote returns something, and True is returned either way.
            If cQuery.Open Then
                cQuery.Data.TableName = "Detalle"
                _Data.Tables.Add(cQuery.Data)
                Dim table As DataTable = Consultar_Despacho_Detalle_Lote()
                If Not IsNothing(table) Then _Data.Tables.Add(table)

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cQuery.MSG_Error, "Obtener_Detalle_Despacho_PickingWeb")
                _MsgError = cQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the dispatch lines for the audit view into Detalle, without location or image data.
    ''' For state PR the audited quantity is filled with the ordered quantity and one package.
    ''' Otherwise the saved audited quantity and the stored package count are read.
    ''' </summary>
    Private Function Obtener_Detalle_Despacho(pEstado As String) As Boolean
        Try
            Dim cQuery As New TQuery(_Transaccion.Conexion)

            cQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            cQuery.Selected(New TField("A", "Detalle_Id", "Detalle_Id"))
            cQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            cQuery.Selected(New TField("B", "Articulo_Codigo_Principal", "Equivalente"))
            cQuery.Selected(New TField("B", "Articulo_Factor_Unidades", "Factor"))
            cQuery.Selected(New TCast(New TValue(0), TypeField.Float, "Empaques"))
            cQuery.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Pedida"))
            If pEstado = "PR" Then
                cQuery.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Auditada"))
                cQuery.Selected(New TValue(1, "Bultos"))
            Else
                cQuery.Selected(New TField("A", "Detalle_Cantidad_Auditada", "Auditada"))
                cQuery.Selected(New TField("A", "Detalle_Bulto", "Bultos"))
            End If
            cQuery.Selected(New TField("B", "Articulo_Decimales", "Decimales"))
            cQuery.Selected(New TField("B", "Articulo_Aplica_Lote", "Aplica_Lote"))

            cQuery.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            cQuery.From(New TFrom("Articulo", "B", True))

            cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            cQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            cQuery.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            ' Only lines in state PR or in the audited state held by _Desp_Estado_Auditado are
            ' wanted. How these OR conditions group with the other Where conditions is decided by
            ' TQuery.
            cQuery.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue("PR"))
            cQuery.WhereOR(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue(_Desp_Estado_Auditado))
            cQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


            ' As in the picking version, a Detalle table already present in _Data makes Add throw,
            ' and the method returns False.
            If cQuery.Open Then
                cQuery.Data.TableName = "Detalle"
                _Data.Tables.Add(cQuery.Data)

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cQuery.MSG_Error, "Obtener_Detalle_Despacho")
                _MsgError = cQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads every lot recorded for the dispatch into the Detalle_Lote table, with the article's
    ''' Vence flag next to each lot's expiry date. Rows carry Articulo_Id but not Detalle_Id, so
    ''' lots are tied to articles, not to individual dispatch lines.
    ''' </summary>
    Private Function Obtener_Detalle_Despacho_Lotes() As Boolean
        Try

            Dim cQuery As New TQuery(_Transaccion.Conexion)

            cQuery.Selected(New TField("A", "Articulo_Id"))
            cQuery.Selected(New TField("A", "Lote_Numero", "Lote"))
            cQuery.Selected(New TField("A", "Lote_Cantidad", "Cantidad"))
            cQuery.Selected(New TField("A", "Lote_Fecha_Vencimiento", "Fecha_Vencimiento"))
            cQuery.Selected(New TField("B", "Articulo_Vence", "Vence"))

            cQuery.From(New TFrom("Inv_Despacho_Detalle_Lote", "A", True))
            cQuery.From(New TFrom("Articulo", "B", True))

            cQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            cQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            cQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            cQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Pedido_Id))
            cQuery.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(_Cols.SubPedido_Id))
            cQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            cQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))


            If cQuery.Open Then
                ' A table named Detalle_Lote already in _Data makes Add throw, which ends in the
                ' Catch.
                cQuery.Data.TableName = "Detalle_Lote"
                _Data.Tables.Add(cQuery.Data)

                Return True
            Else
                MENSAJES.Metodos.Save_Msg(Me, cQuery.MSG_Error, "Obtener_Detalle_Despacho_Lotes")
                _MsgError = cQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

End Class
