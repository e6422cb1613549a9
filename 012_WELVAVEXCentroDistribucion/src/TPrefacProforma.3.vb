' Reads and updates prefactura and proforma headers through the query, update and stored-procedure
' helpers, all on the connection of _Transaccion. List builds a header listing whose table and
' column names come from the text of _Cols.Tipo, and Imprimir loads one proforma header with its
' joined names plus its detail. VerificarDisponible returns an availability result as the table
' Articulos. Aplicar_Proforma, Picking and Facturar change the record whose keys are in _Cols, so
' those keys must be loaded first. Query results replace the contents of _Data, and failures are
' logged and left in _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Partial Public Class TPrefacProforma
    Inherits TManagerTable

    ''' <summary>
    ''' Names are composed from _Cols.Tipo: when its text is "Prefactura", the id column is
    ''' Prefactura_Id, the date column is Prefactura_Fecha and the table is
    ''' PV_Prefactura_Encabezado. Returns True even when no rows match; only _Eof tells the caller
    ''' the result is empty.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            Dim Filter As New TQuery(_Transaccion.Conexion)

            Filter.Selected(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Id"), _Cols.Tipo.ToString))
            Filter.Selected(New TField("A", "Cliente_Id", "Cliente"))
            ' The client name and route columns have a different name in each header table, so
            ' they are chosen by type but given the same aliases Nombre and Ruta.
            If _Cols.Tipo = tipoFactura.Prefactura Then
                Filter.Selected(New TField("A", "Prefactura_Cliente", "Nombre"))
                Filter.Selected(New TField("A", "Prefactura_Cliente_Ruta", "Ruta"))
            Else
                Filter.Selected(New TField("A", "Proforma_Cliente", "Nombre"))
                Filter.Selected(New TField("A", "Proforma_Cliente_Ruta", "Ruta"))
            End If
            Filter.Selected(New TField("B", "Cliente_Direccion", "Direccion"))
            Filter.Selected(New TField("B", "Cliente_Telefono", "Telefono"))
            If _Cols.Tipo = tipoFactura.Prefactura Then
                ' The Estado column is added only for prefacturas: a stored state of GU shows as
                ' GUARDADO, and the constructor's value APLICADO is the result for any other
                ' state.
                Dim vEstado As New TCase(New TField("A", "Prefactura_Estado"), New TValue("APLICADO"), "Estado")
                vEstado.AddWhen(New TValue("GU"), New TValue("GUARDADO"))
                Filter.Selected(vEstado)
            End If
            ' Both dates come back as text in the YYYYMMdd format, aliased Fecha and Vence.
            Filter.Selected(New TDateTOString(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Fecha")), FormatoFechas.YYYYMMdd, "Fecha"))
            Filter.Selected(New TDateTOString(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Fecha_Vencimiento")), FormatoFechas.YYYYMMdd, "Vence"))

            ' Header A and Cliente B are joined by the Emp_Id and Cliente_Id conditions added at
            ' the end of the Where list.
            Filter.From(New TFrom(String.Concat("PV_", _Cols.Tipo.ToString, "_Encabezado"), "A", True))
            Filter.From(New TFrom("Cliente", "B", True))

            Filter.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            Filter.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            ' The state value "TO" turns off the state filter, so headers in every state are
            ' listed.
            If Param.Estado <> "TO" Then Filter.Where(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Estado")), OperadoresFiltros.Igual, New TValue(Param.Estado))
            ' FechaDesde and FechaHasta are both inclusive bounds on the header date.
            Filter.Where(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Fecha")), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            Filter.Where(New TField("A", String.Concat(_Cols.Tipo.ToString, "_Fecha")), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta))
            Filter.OrdenBy("A", String.Concat(_Cols.Tipo.ToString, "_Fecha"), TipoOrden.Descendente)
            ' The client condition is added only when TipoFiltro is TParam.Cliente, so any other
            ' filter type lists every client.
            If Param.TipoFiltro = TParam.Cliente Then
                Filter.Where(New TField("A", "Cliente_Id"), OperadoresFiltros.Igual, New TValue(Param.Cliente))
            End If
            Filter.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Filter.Where(New TField("B", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            If Filter.Open Then
                _Eof = Filter.RowCount <= 0

                ' The dataset is cleared only after the query succeeds, so a failed query leaves
                ' the previous result in place. _Cols is reset because the listing no longer
                ' matches any single loaded record.
                Clear()

                _Data.Tables.Add(Filter.Data)
                _MsgError = ""
                _Cols.Initialize()

                Return True
            Else
                Save_Msg(Me, Filter.MSG_Error, NameOf(List))
                _MsgError = Filter.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Always reads the proforma tables, whatever _Cols.Tipo holds. The proforma is located by
    ''' Emp_Id, Suc_Id and the value in _Cols.Prefactura_Id.
    ''' </summary>
    Public Function Imprimir() As Boolean
        Try
            ' Proforma_Credito of 0 gives Contado, and the constructor's value Crédito is the
            ' result for any other value. The result is exposed as Proforma_Tipo.
            Dim vTipo As New TCase(New TField("A", "Proforma_Credito"), New TValue("Crédito"), "Proforma_Tipo")
            vTipo.AddWhen(New TValue(0), New TValue("Contado"))

            Dim Filter As New TQuery(_Transaccion.Conexion)

            Filter.Selected(New TField("A", "Emp_Id"))
            Filter.Selected(New TField("B", "Emp_Nombre"))
            Filter.Selected(New TField("A", "Suc_Id"))
            Filter.Selected(New TField("C", "Suc_Nombre"))
            Filter.Selected(New TField("A", "Proforma_Id"))
            Filter.Selected(New TField("A", "Cliente_Id"))
            Filter.Selected(New TField("D", "Cliente_Nombre"))
            Filter.Selected(New TField("A", "Vendedor_Id"))
            Filter.Selected(New TField("E", "Vendedor_Nombre_Completo", "Vendedor_Nombre"))
            Filter.Selected(New TField("A", "Proforma_Fecha"))
            Filter.Selected(New TField("A", "Proforma_Fecha_Vencimiento"))
            Filter.Selected(vTipo)
            Filter.Selected(New TField("A", "Proforma_Observacion"))
            Filter.Selected(New TField("A", "Proforma_Articulos"))
            Filter.Selected(New TField("A", "Proforma_Costo"))
            Filter.Selected(New TField("A", "Proforma_Subtotal"))
            Filter.Selected(New TField("A", "Proforma_Descuento"))
            Filter.Selected(New TField("A", "Proforma_Gasto"))
            Filter.Selected(New TField("A", "Proforma_Impuesto"))
            Filter.Selected(New TField("A", "Proforma_Total"))
            ' Adds a constant empty text column so the header result also carries
            ' Proforma_Servicio_Total.
            Filter.Selected(New TValue("", "Proforma_Servicio_Total"))

            Filter.From(New TFrom("PV_Proforma_Encabezado", "A", True))
            Filter.From(New TFrom("Empresa", "B", True))
            Filter.From(New TFrom("Sucursal", "C", True))
            Filter.From(New TFrom("Cliente", "D", True))
            Filter.From(New TFrom("Vendedor", "E", True))

            Filter.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Filter.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Filter.Where(New TField("A", "Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Prefactura_Id))

            ' The joins run in a chain: Empresa on company, Sucursal on company and branch,
            ' Cliente on company and client, Vendedor on company and vendor. A header with a
            ' missing client or vendor row therefore returns nothing.
            Filter.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            Filter.Where(New TField("C", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            Filter.Where(New TField("C", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))
            Filter.Where(New TField("D", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            Filter.Where(New TField("D", "Cliente_Id"), OperadoresFiltros.Igual, New TField("A", "Cliente_Id"))
            Filter.Where(New TField("E", "Emp_Id"), OperadoresFiltros.Igual, New TField("D", "Emp_Id"))
            Filter.Where(New TField("E", "Vendedor_Id"), OperadoresFiltros.Igual, New TField("A", "Vendedor_Id"))
            If Filter.Open Then
                ' Unlike List, an empty result is a failure here: it returns False with "No hay
                ' datos" and resets _Cols.
                If Filter.RowCount > 0 Then
                    _Eof = False

                    Clear()

                    Filter.Data.TableName = "Encabezado"
                    _Data.Tables.Add(Filter.Data)

                    ' Tipo is set before Determinar_Detalle runs and stays Proforma afterward. The
                    ' detail table it returns is added next to the Encabezado table.
                    _Cols.Tipo = tipoFactura.Proforma
                    _Data.Tables.Add(Determinar_Detalle())

                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Save_Msg(Me, Filter.MSG_Error, NameOf(Imprimir))
                _MsgError = Filter.MSG_Error
                Return False
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Parameters are passed by position, so their order (company, branch, warehouse, id) must
    ''' match the stored procedure's parameter list. On failure _Data is not cleared.
    ''' </summary>
    Public Function VerificarDisponible(pParam As ParamFilter) As Boolean
        VerificarDisponible = False
        Try
            Dim PV_Inv_Vendedor As New TStoreProcedure(_Transaccion.Conexion)

            ' ResultData is turned on so the procedure's result set is kept in Data, which is then
            ' renamed and stored.
            PV_Inv_Vendedor.ResultData = True
            PV_Inv_Vendedor.SpName = "INV_Prefactura_Verificar_Disp"
            PV_Inv_Vendedor.Param(New TValue(pParam.Empresa), TTipoParamSP.Input)
            PV_Inv_Vendedor.Param(New TValue(pParam.Sucursal), TTipoParamSP.Input)
            PV_Inv_Vendedor.Param(New TValue(pParam.Bodega), TTipoParamSP.Input)
            PV_Inv_Vendedor.Param(New TValue(pParam.Id), TTipoParamSP.Input)
            If Not PV_Inv_Vendedor.Execute Then
                Save_Msg(Me, PV_Inv_Vendedor.MSG_Error, NameOf(VerificarDisponible))
                _MsgError = PV_Inv_Vendedor.MSG_Error
                Return False
            End If

            Clear()

            PV_Inv_Vendedor.Data.TableName = "Articulos"
            _Data.Tables.Add(PV_Inv_Vendedor.Data)

            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Marks the proforma identified by Emp_Id, Suc_Id and _Cols.Proforma_Id as AP, stamped with
    ''' the current local time and the given user. No transaction is begun here.
    ''' </summary>
    Public Function Aplicar_Proforma(pUsuario_Id As Integer) As Boolean
        Try
            Dim Update As New TUpdate(_Transaccion.Conexion)

            Update.Table = "PV_Proforma_Encabezado"
            Update.SetValue("Proforma_Estado", New TValue("AP"))
            Update.SetValue("Proforma_Fecha_Aplica", New TValue(Now))
            Update.SetValue("Proforma_Usuario_Aplica", New TValue(pUsuario_Id))

            Update.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Update.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            Update.Where(New TField("Proforma_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Proforma_Id))
            If Update.Execute Then
                Return True
            Else
                _MsgError = Update.MSG_Error
                Save_Msg(Me, _MsgError, NameOf(Aplicar_Proforma))
                Return False
            End If
        Catch ex As Exception
            _MsgError = ex.Message
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' ModifySinTransaccion runs inside the transaction opened here. If it fails, its _MsgError is
    ''' rethrown so that the save and the procedure are rolled back together.
    ''' </summary>
    Public Function Picking(pBodega_Id As Integer) As Boolean
        Try
            _Transaccion.BeginTransaction()

            If ModifySinTransaccion() Then
                Dim PV_Facturar As New TStoreProcedure(_Transaccion.Conexion)

                ' Positional parameters: company, branch, warehouse, prefactura id, user and the
                ' exchange-rate amount in _Moneda_Tipo_Cambio.Col.Monto. That rate must be loaded
                ' before the call.
                PV_Facturar.SpName = "Inv_Prefactura_Aplicar"
                PV_Facturar.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(pBodega_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Prefactura_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Usuario_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Moneda_Tipo_Cambio.Col.Monto), TTipoParamSP.Input)
                If Not PV_Facturar.Execute Then Throw New Exception(PV_Facturar.MSG_Error)

            Else
                Throw New Exception(_MsgError)
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs up to four steps in one transaction: optional spare-part release, record save, the
    ''' invoicing procedure, and an optional repair update. A failure in any of them rolls back the
    ''' whole sequence.
    ''' </summary>
    Public Function Facturar(pBodega_Id As Integer, pDescomprometer_Repuestos As Boolean) As Boolean
        Facturar = False
        Try
            _Transaccion.BeginTransaction()

            ' The release runs before the save and the invoicing procedure. Actualizar_Reparacion
            ' runs only afterwards, and only when the same flag is set.
            If pDescomprometer_Repuestos Then
                If Not Descomprometer_Repuestos(pBodega_Id) Then
                    Throw New Exception(_MsgError)
                End If
            End If

            If ModifySinTransaccion() Then
                Dim PV_Facturar As New TStoreProcedure(_Transaccion.Conexion)

                ' Same positional parameters as in Picking, sent to the invoicing procedure
                ' instead.
                PV_Facturar.SpName = "Inv_Prefactura_Facturar"
                PV_Facturar.Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(pBodega_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Prefactura_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Cols.Usuario_Id), TTipoParamSP.Input)
                PV_Facturar.Param(New TValue(_Moneda_Tipo_Cambio.Col.Monto), TTipoParamSP.Input)
                If Not PV_Facturar.Execute Then Throw New Exception(PV_Facturar.MSG_Error)

            Else
                Throw New Exception(_MsgError)
            End If

            If pDescomprometer_Repuestos Then
                If Not Actualizar_Reparacion() Then
                    Throw New Exception(_MsgError)
                End If
            End If

            _Transaccion.Commit()

            Return True
        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
End Class
