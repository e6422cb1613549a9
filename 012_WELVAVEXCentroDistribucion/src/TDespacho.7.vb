' Methods of the dispatch manager that act on one dispatch order or route, building SQL through
' the query objects on the current transaction's connection. NoFacturar, in one transaction, sets
' the order's billing-queue state and, when the header has the direct-billing flag, inserts
' negated detail quantities into a commitment queue. Consultar_Estado_Factura finds a pending
' queue entry, checks credit unless the invoice is cash, and then calls Actualizar_Estado_Factura.
' DespachoXRuta calls Clear before it adds its result to the shared _Data set.
' Obtener_Detalle_Pedido only appends a table named Detalle, so it can follow a load. Failures
' come back as a returned message or through _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.MENSAJES


Partial Public Class TDespacho
    Inherits WELVAVEX.AccesoTablas.TManagerTable

#Region "Atributos"
#End Region

#Region "Metodos Publicos"

    ''' <summary>
    ''' Returns an empty string on success, otherwise an error message. It relies on _Cols holding
    ''' the current order's key (Emp_Id, Suc_Id, CEDI_Id, Pedido_Id), because every statement below
    ''' filters on those four values.
    ''' </summary>
    Public Function NoFacturar() As String
        Dim ResultError As String = ""
        Dim bNoFacturar As Boolean = False
        Try
            Dim stUpdate As New WELVAVEX.AccesoDatos.TUpdate(Me._Transaccion.Conexion)
            Dim stInsert As New WELVAVEX.AccesoDatos.TInsert(Me._Transaccion.Conexion)
            Dim stQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            ' The transaction begins before the update, so the state change and the commitment
            ' insert are committed or rolled back together.
            Me._Transaccion.BeginTransaction()

            stUpdate.Table = "INV_Cola_Despacho_Fact"
            ' Each Where below narrows the update, so Cola_Estado becomes 2 on every queue row for
            ' this order's key.
            stUpdate.SetValue("Cola_Estado", New TValue(2))

            stUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
            stUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
            stUpdate.Where(New TField("Cedi_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
            stUpdate.Where(New TField("Pedido_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pedido_Id))


            If stUpdate.Execute() Then
                ' Reads the header's Desp_Factura_Directo flag. If the query fails or finds no
                ' header, bNoFacturar stays False and no commitment rows are written.
                stQuery.Selected(New TField("A", "Desp_Factura_Directo"))
                stQuery.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
                stQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                stQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                stQuery.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
                stQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pedido_Id))

                If stQuery.Open() Then
                    If stQuery.RowCount > 0 Then
                        ' CBool on a DBNull value throws, which sends control to the Catch and
                        ' rolls back the state change.
                        bNoFacturar = CBool(stQuery.Data.Rows(0).Item("Desp_Factura_Directo"))
                    End If
                End If

                If bNoFacturar = True Then
                    ' Builds an INSERT ... SELECT with one commitment row per detail line of the
                    ' order. Only lines with SubPedido_Id and Detalle_Id greater than 0 are
                    ' copied.
                    stInsert.Table = "Inv_Cola_Comprometido"
                    stInsert.Into("Emp_Id", New TValue(Me._Cols.Emp_Id))
                    stInsert.Into("Suc_Id", New TValue(Me._Cols.Suc_Id))
                    stInsert.Into("Bodega_Id", New TField("A", "Bodega_CEDI"))
                    stInsert.Into("Articulo_Id", New TField("A", "Articulo_Id"))
                    ' Now is evaluated once while the statement is built, so every inserted row
                    ' gets the same Cola_Fecha.
                    stInsert.Into("Cola_Fecha", New TValue(Now))
                    ' Stores the ordered quantity negated. For example, Detalle_Cantidad_Pedida 12
                    ' becomes Cola_Cantidad -12, tagged with Documento_Tipo NOF and the order
                    ' number.
                    stInsert.Into("Cola_Cantidad", New TExpOperation(New TField("A", "Detalle_Cantidad_Pedida"), OperacionExp.Mult, New TValue("-1")))
                    stInsert.Into("Documento_Tipo", New TValue("NOF"))
                    stInsert.Into("Documento_Id", New TValue(Me._Cols.Pedido_Id))
                    stInsert.From(New TFrom("INV_Despacho_Detalle", "A", True))
                    stInsert.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                    stInsert.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.CEDI_Id))
                    stInsert.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                    stInsert.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Pedido_Id))
                    stInsert.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Mayor, New TValue(0))
                    stInsert.Where(New TField("A", "Detalle_Id"), OperadoresFiltros.Mayor, New TValue(0))
                    If Not stInsert.Execute() Then
                        ' Raising the exception makes the Catch roll back the Cola_Estado update
                        ' as well, so no half-done change is kept.
                        Throw New Exception(stInsert.MSG_Error)
                    End If
                End If

            Else
                ' When the update fails, its message becomes the result and no insert is tried.
                ' Commit below still runs.
                ResultError = stUpdate.MSG_Error
            End If
            Me._Transaccion.Commit()

        Catch ex As Exception
            ' Any exception from the steps above undoes the whole transaction, and its message is
            ' returned to the caller.
            Me._Transaccion.RollBack()
            ResultError = ex.Message
        End Try
        Return ResultError
    End Function

    ''' <summary>
    ''' Returns True only when a pending queue entry exists, the credit check (if any) passes and
    ''' Actualizar_Estado_Factura succeeds. Every False path leaves a reason in _MsgError.
    ''' </summary>
    Public Function Consultar_Estado_Factura(pEmp_Id As Integer, pSuc_Id As Integer, pConsecutivo_Id As Long, pTipoFactura As String) As Boolean
        Try
            Dim stQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)
            stQuery.Selected(New TField("A", "Pedido_Tipo"))
            stQuery.Selected(New TField("A", "Prefactura_Id"))
            stQuery.Selected(New TField("A", "Cola_TipoDoc"))
            stQuery.Selected(New TField("A", "Cola_Estado"))

            stQuery.From(New TFrom("INV_Cola_Despacho_Fact", "A", True))
            ' The lookup uses only the consecutive number, Pedido_Tipo 3 and Cola_Estado 0. The
            ' company and branch parameters are only passed on to the called methods.
            stQuery.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(pConsecutivo_Id))
            stQuery.Where(New TField("A", "Pedido_Tipo"), OperadoresFiltros.Igual, New TValue(3))
            stQuery.Where(New TField("A", "Cola_Estado"), OperadoresFiltros.Igual, New TValue(0))

            If stQuery.Open() Then
                If stQuery.RowCount > 0 Then
                    ' The comparison ignores case, so "contado" or "Contado" skip the credit
                    ' check. If pTipoFactura is Nothing, ToUpper throws and the Catch returns
                    ' False.
                    If pTipoFactura.ToUpper <> "CONTADO" Then
                        ' Only the first matching row's Prefactura_Id is used, both here and in
                        ' the update call.
                        If TieneCredito(pEmp_Id, pSuc_Id, CStr(stQuery.Data.Rows(0).Item("Prefactura_Id"))) = False Then
                            _MsgError = "No hay crédito disponible"
                            Return False
                        End If
                    End If
                    ' The credit check runs first, so a rejected credit invoice never reaches
                    ' Actualizar_Estado_Factura from this method.
                    If Actualizar_Estado_Factura(pConsecutivo_Id, pTipoFactura, pEmp_Id, pSuc_Id, CStr(stQuery.Data.Rows(0).Item("Prefactura_Id"))) Then
                        Return True
                    Else
                        _MsgError = "El tipo no fue actualizado"
                        Return False
                    End If
                Else
                    _MsgError = "No hay datos"
                    Return False
                End If
            Else
                ' A failed Open is logged under this method's name, and its message is kept for
                ' the caller.
                Metodos.Save_Msg(Me, stQuery.MSG_Error, "Consultar_Estado_Factura")
                _MsgError = stQuery.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the dispatches of one route into _Data and resets the row cursor. Returns False with
    ''' _MsgError set if the query fails.
    ''' </summary>
    Public Function DespachoXRuta(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim stQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            ' Builds a CASE on Desp_Tipo: 1 gives FRANQ, 2 gives REG-SIMP, 3 gives CLIENTE, and
            ' any other value falls back to SUC, all in the column Desp_Tipo_Nombre.
            Dim Tipo_Nombre As New WELVAVEX.AccesoDatos.TCase(New TField("A", "Desp_Tipo"), New TValue("SUC"), "Desp_Tipo_Nombre")
            Tipo_Nombre.AddWhen(New TValue(1), New TValue("FRANQ"))
            Tipo_Nombre.AddWhen(New TValue(2), New TValue("REG-SIMP"))
            Tipo_Nombre.AddWhen(New TValue(3), New TValue("CLIENTE"))

            stQuery.Selected(New TField("A", "Suc_Id"))
            stQuery.Selected(New TField("A", "Pedido_Id", "Pedido"))
            stQuery.Selected(New TField("A", "SubPedido_Id", "Id"))
            ' Joins the client id and name with " - " into one Cliente_Nombre column, for display.
            stQuery.Selected(New TConcat("C", "Cliente_Id", "C", "Cliente_Nombre", "Cliente_Nombre", " - "))

            stQuery.Selected(New TField("A", "Desp_Estado", "Estado"))
            stQuery.Selected(New TField("A", "Desp_Despachado_Lineas", "Lineas"))
            stQuery.Selected(New TField("A", "Desp_Despachado_Cantidad", "Cantidad"))
            stQuery.Selected(New TDateTOString(New TField("A", "Desp_Fecha_Aplicado"), FormatoFechas.ddMMYYYY, "Fecha"))
            stQuery.Selected(New TField("R", "Ruta_Orden", "Orden"))
            stQuery.Selected(New TField("C", "Cliente_Id", "Cliente_Id"))
            stQuery.Selected(New TField("A", "Desp_Comentario", "Comentario"))
            stQuery.Selected(New TField("A", "Desp_Tipo"))
            stQuery.Selected(Tipo_Nombre)
            stQuery.Selected(New TField("S", "Suc_Nombre"))

            ' The four tables are joined by the equality conditions in the Where list. A dispatch
            ' whose client has no Inv_Ruta_Cliente row for Param.Ruta does not appear.
            stQuery.From(New TFrom("Inv_Despacho_Encabezado", "A", True))
            stQuery.From(New TFrom("Cliente", "C", True))
            stQuery.From(New TFrom("Inv_Ruta_Cliente", "R", True))
            stQuery.From(New TFrom("Sucursal", "S", True))

            stQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' The CEDI column is compared with Param.Sucursal, so callers must pass the
            ' distribution centre id in that field.
            stQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            stQuery.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            stQuery.Where(New TField("C", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            stQuery.Where(New TField("A", "Desp_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            stQuery.Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            stQuery.Where(New TField("R", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            stQuery.Where(New TField("R", "Cliente_Id"), OperadoresFiltros.Igual, New TField("C", "Cliente_Id"))
            stQuery.Where(New TField("R", "Ruta_Id"), OperadoresFiltros.Igual, New TValue(Param.Ruta))
            ' Only headers with Prov_Distribuye equal to 0 are listed.
            stQuery.Where(New TField("A", "Prov_Distribuye"), OperadoresFiltros.Igual, New TValue(0))
            stQuery.Where(New TField("S", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            stQuery.Where(New TField("S", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            ' Sorting by Ruta_Orden returns the rows in route sequence.
            stQuery.OrdenBy("R", "Ruta_Orden", TipoOrden.Ascendente)
            If stQuery.Open Then
                ' _Eof is True when no rows came back. Clear runs before the new table is added,
                ' and _Cols.Initialize runs after.
                _Eof = (stQuery.RowCount <= 0)
                Clear()
                _Data.Tables.Add(stQuery.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                Metodos.Save_Msg(Me, stQuery.MSG_Error, "DespachoXRuta")
                _MsgError = stQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Appends the ordered lines of one sub-order, with article names, to _Data. It does not clear
    ''' what is already loaded.
    ''' </summary>
    Public Function Obtener_Detalle_Pedido(Param As WELVAVEX.AccesoTablas.ParamFilter) As Boolean
        Try
            Dim stQuery As New WELVAVEX.AccesoDatos.TQuery(Me._Transaccion.Conexion)

            stQuery.Selected(New TField("A", "Articulo_Id", "Id"))
            stQuery.Selected(New TField("B", "Articulo_Nombre", "Nombre"))
            stQuery.Selected(New TField("A", "Detalle_Cantidad_Pedida", "Pedida"))

            stQuery.From(New TFrom("Inv_Despacho_Detalle", "A", True))
            stQuery.From(New TFrom("Articulo_Info", "B", True))

            stQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            stQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            stQuery.Where(New TField("A", "Cedi_Id"), OperadoresFiltros.Igual, New TValue(Param.CEDI))
            stQuery.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))
            ' The sub-order filter limits the rows to a single SubPedido_Id, unlike NoFacturar,
            ' which takes every sub-order above 0.
            stQuery.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Param.SubPedido))

            stQuery.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            stQuery.Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("A", "Articulo_Id"))

            If stQuery.Open Then
                ' A DataSet rejects a second table with the same name. Calling this twice without
                ' clearing throws, and the Catch then returns False.
                stQuery.Data.TableName = "Detalle"
                _Data.Tables.Add(stQuery.Data)
                Return True
            Else
                Metodos.Save_Msg(Me, stQuery.MSG_Error, "Obtener_Detalle_Pedido")
                _MsgError = stQuery.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#End Region
End Class
