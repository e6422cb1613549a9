' Reads and rebuilds sale documents for the invoice manager through `TQuery` and `TStoreProcedure`
' objects on the shared `_Transaccion` connection, using the keys held in `_Cols` and filling
' `_Cols`, `_ColsPrefactura` or `_Data`. Errors are logged with `Save_Msg`, kept in `_MsgError`
' and reported to the caller as `Nothing` or `False`, not thrown. The `Record_Load_*` subs read
' the first row of `_Data`'s first table, so a query must have filled `_Data` before they run.
' `ReHacer` renumbers a document inside a transaction, `Exists` looks for a matching ticket and
' then a matching invoice, and the dispatch query tries ticket lines before invoice lines.
Imports System.Data
Imports System.Math
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.SECMOD.AccesoTablas
Imports System.Windows.Forms
Imports WELVAVEX.MSGERR.Componente
Imports WELVAVEX.MENSAJES.Metodos
Imports WELVAVEX.INVEN.AccesoTablas
Imports WELVAVEX.PARAMS
Imports WELVAVEX.MODEDREAL
Imports NReco.PdfGenerator
Imports QRCoder
Imports System.Drawing.Imaging
Imports System.Drawing
Imports InterfazAPI.Enums
Imports InterfazAPI.A
Imports InterfazAPI.Barras

Partial Public Class TFactura
    Inherits TManagerTable

#Region " Code Execute SQL "
    'este proceso llama el evento seleccionar, de la facturas que se sacaron con prefactura.
    Function SeleccionaPrefactura() As DataTable
        ' `_ColsPrefactura` gets a fresh instance before every lookup. On success the rows are
        ' only returned here; `Record_Load_Prefactura` fills the record from `_Data`, not from
        ' this return value.
        _ColsPrefactura = New TRegPrefactura
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            MyQuery.Selected(New TField("A", "Prefactura_Fecha"))
            MyQuery.Selected(New TField("A", "Prefactura_Transporte"))
            MyQuery.Selected(New TField("A", "Prefactura_Transporte_Fecha"))
            MyQuery.From(New TFrom("PV_Prefactura_Encabezado", "A", True))
            ' The key is company, branch and `_Cols.PreFactura_id`, so all three must be set in
            ' `_Cols` before the call.
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyQuery.Where(New TField("A", "Prefactura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.PreFactura_id))
            If MyQuery.Open Then
                ' An empty result also returns `Nothing`, just like a failed query, but on this
                ' path `_MsgError` is left untouched. Callers can only tell the two cases apart
                ' through the error text.
                If MyQuery.RowCount > 0 Then Return MyQuery.Data
                _ColsPrefactura.Initialize()
                Return Nothing
            Else
                ' The query failed to open. The query's own error text is logged under this
                ' method's name and kept in `_MsgError`.
                Save_Msg(Me, MyQuery.MSG_Error, "SeleccionaPrefactura")
                _MsgError = MyQuery.MSG_Error
                Return Nothing
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    'aqui se carga el registro de prefactura, este proceso lo hizmos  llena al unir general de facturacion solo para traer la info de trnsporte
    Protected Sub Record_Load_Prefactura()
        ' Only `Fecha` and `Transporte` are loaded. `Prefactura_Transporte_Fecha`, which
        ' `SeleccionaPrefactura` also selects, is not read.
        _ColsPrefactura.Initialize()
        ' Cargar las filas en los objetos
        With _Data.Tables(0).Rows(0)
            _ColsPrefactura.Fecha = CType(.Item("Prefactura_Fecha"), Date)
            _ColsPrefactura.Transporte = CType(.Item("Prefactura_Transporte"), Boolean)
        End With
    End Sub

    ' Nuevo metodo para cargar los datos del registro de regalia 18/08/2022
    Protected Sub Record_Load_Regalia()
        ' Maps a regalia row onto the invoice record. `Regalia_Id` lands in `Factura_Id`, so any
        ' later method keyed on `Factura_Id` works with the regalia number. Every listed column
        ' must be non-null, or `CType` throws, since this sub has no error handling.
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = CType(.Item("Emp_Id"), Integer)
            _Cols.Suc_Id = CType(.Item("Suc_Id"), Integer)
            _Cols.Caja_Id = CType(.Item("Caja_Id"), Integer)
            _Cols.Factura_Id = CType(.Item("Regalia_Id"), Long)
            _Cols.Mov_Id = CType(.Item("Mov_Id"), Integer)
            _Cols.Bodega_Id = CType(.Item("Bodega_Id"), Integer)
            _Cols.Cliente_Id = CType(.Item("Cliente_Id"), Integer)
            _Cols.Operacion_id = CType(.Item("Operacion_id"), Integer)
            _Cols.Cierre_id = CType(.Item("Cierre_id"), Integer)
            _Cols.Usuario_Id = CType(.Item("Usuario_Id"), Integer)
            _Cols.Vendedor_Id = CType(.Item("Vendedor_Id"), Integer)
            _Cols.Fecha = CType(.Item("Regalia_Fecha"), Date)
            _Cols.Articulos = CType(.Item("Regalia_Articulos"), Double)
            _Cols.Cliente = CType(.Item("Regalia_Cliente"), String)
            _Cols.Costo = CType(.Item("Regalia_Costo"), Double)
            _Cols.Total = CType(.Item("Regalia_Total"), Double)
            _Cols.Nota_Encabezado = CType(.Item("Regalia_Nota_Encabezado"), String)
            _Cols.Nota_Pie = CType(.Item("Regalia_Nota_Pie"), String)
            _Cols.Identificacion_Id = CType(.Item("Identificacion_Id"), String)
            _Cols.Identificacion_Nombre = CType(.Item("Identificacion_Nombre"), String)
        End With
    End Sub

    ''' <summary>
    ''' Renumbers the current document (`_Cols` keys) to `pFactura_id_new` through the
    ''' `Pv_Factura_Rehacer` procedure. Returns `True` only after a commit.
    ''' </summary>
    Function ReHacer(ByVal pFactura_id_new As Long) As Boolean
        Try
            _Transaccion.BeginTransaction()
            Dim ExisteTicket As Boolean = False
            ' The new number is checked with `ExistsTicketFactura` inside the open transaction. If
            ' it is already taken, the exception jumps to the `Catch` block, which rolls back.
            If ExistsTicketFactura(pFactura_id_new) = False Then
                Dim SpRehacer As New TStoreProcedure(_Transaccion.Conexion)
                With SpRehacer
                    .SpName = "Pv_Factura_Rehacer"
                    ' Parameters are passed by position: company, document type, branch, till, old
                    ' number, new number, operation, closing, user. This order must match the
                    ' procedure's parameter list.
                    .Param(New TValue(_Cols.Emp_Id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.TipoDoc_id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Suc_Id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Caja_Id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Factura_Id), TTipoParamSP.Input)
                    .Param(New TValue(pFactura_id_new), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Operacion_id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Cierre_id), TTipoParamSP.Input)
                    .Param(New TValue(_Cols.Usuario_Id), TTipoParamSP.Input)
                    ' A failed execution is turned into an exception so that the single `Catch`
                    ' block logs it, stores it and rolls back the transaction.
                    If .Execute = False Then
                        Throw New Exception(.MSG_Error)
                    End If
                End With
                _Transaccion.Commit()
                Return True
            Else
                Throw New Exception(", el número de factura ya existe")
            End If
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Decides whether the record in `_Cols` is already stored. A row counts as a match when it has
    ''' the same company, document type, branch, till and number, plus the same client and a total
    ''' within 0.01. `Ticket_Encabezado` is checked first, then `Factura_Encabezado`.
    ''' </summary>
    Function Exists() As Boolean
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            MyQuery.Selected(New TField("A", "Cliente_Id"))
            MyQuery.Selected(New TField("A", "Factura_Fecha"))
            MyQuery.Selected(New TField("A", "Factura_Total"))
            MyQuery.From(New TFrom("Ticket_Encabezado", "A", False))
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            MyQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    Dim vFecha_Ticket As Date = CDate(MyQuery.Data.Rows(0)("Factura_Fecha"))
                    ' `And` evaluates both sides, and the `Object` comparisons rely on late
                    ' binding. A DBNull in `Cliente_Id` or `Factura_Total` would raise an
                    ' exception here, which the `Catch` block turns into `False`.
                    If MyQuery.Data.Rows(0)("Cliente_Id") = _Cols.Cliente_Id And
                       Math.Abs(MyQuery.Data.Rows(0)("Factura_Total") - _Cols.Total) < 0.01 Then
                        ' An exact date match is accepted directly.
                        If vFecha_Ticket = _Cols.Fecha Then Return True
                        ' If the stored ticket time is midnight, `_Cols.Fecha` is also accepted
                        ' when it falls strictly between 0 and 60 seconds later. For example,
                        ' stored D 00:00:00 against D 00:00:30 gives 30 and matches, while D
                        ' 00:01:00 gives 60 and does not.
                        If vFecha_Ticket.ToString("HH:mm:ss") = "00:00:00" Then
                            If DateDiff(DateInterval.Second, vFecha_Ticket, _Cols.Fecha) > 0 AndAlso DateDiff(DateInterval.Second, vFecha_Ticket, _Cols.Fecha) < 60 Then Return True
                        End If
                    End If
                End If
            Else
                ' A failed open is thrown and ends up as `False`. "Not found" and "error"
                ' therefore return the same value, and only `_MsgError` separates them.
                Throw New Exception(MyQuery.MSG_Error)
            End If
            ' The same query object is cleared and reused for the invoice table, so no selections
            ' or filters from the ticket lookup carry over.
            MyQuery.Clear()
            MyQuery.Selected(New TField("A", "Cliente_Id"))
            MyQuery.Selected(New TField("A", "Factura_Fecha"))
            MyQuery.Selected(New TField("A", "Factura_Total"))
            MyQuery.From(New TFrom("Factura_Encabezado", "A", False))
            MyQuery.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            MyQuery.Where(New TField("A", "TipoDoc_id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
            MyQuery.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
            MyQuery.Where(New TField("A", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
            MyQuery.Where(New TField("A", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    ' Unlike the ticket branch, invoices need an exact date match, with no
                    ' midnight tolerance.
                    If MyQuery.Data.Rows(0)("Cliente_Id") = _Cols.Cliente_Id And
                        MyQuery.Data.Rows(0)("Factura_Fecha") = _Cols.Fecha And
                        Math.Abs(MyQuery.Data.Rows(0)("Factura_Total") - _Cols.Total) < 0.01 Then
                        Return True
                    End If
                End If
            Else
                Throw New Exception(MyQuery.MSG_Error)
            End If

            Return False
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Exists")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the dispatch lines of the current document into `_Data`: article, name, quantity and
    ''' the three warehouse position columns, sorted by A1, A2, A3. Returns `False` with `_MsgError`
    ''' set if neither ticket nor invoice lines are found.
    ''' </summary>
    Function Consultar_Datos_Despacho_Facturacion() As Boolean
        Try
            Dim MyQuery As New TQuery(_Transaccion.Conexion)
            With MyQuery
                .Selected(New TField("F", "Articulo_Id"))
                .Selected(New TField("A", "Articulo_Nombre"))
                .Selected(New TField("F", "Detalle_Cantidad"))
                .Selected(New TField("B", "AxB_Posicion_A1"))
                .Selected(New TField("B", "AxB_Posicion_A2"))
                .Selected(New TField("B", "AxB_Posicion_A3"))
                .From(New TFrom("Ticket_Detalle", "F", True))
                .From(New TFrom("Articulo_Info", "A", True))
                .From(New TFrom("Articulo_x_Bodega", "B", True))
                .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("F", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                .Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                .Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                .Where(New TField("F", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                ' The field-to-field filters join the detail lines to `Articulo_Info` and
                ' `Articulo_x_Bodega`. A line whose article has no `Articulo_x_Bodega` row for
                ' that branch and warehouse is left out of the result.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))

                .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
                .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("F", "Bodega_Id"))
                .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))

                .OrdenBy("B", "AxB_Posicion_A1", TipoOrden.Ascendente)
                .OrdenBy("B", "AxB_Posicion_A2", TipoOrden.Ascendente)
                .OrdenBy("B", "AxB_Posicion_A3", TipoOrden.Ascendente)
            End With

            If MyQuery.Open Then
                If MyQuery.RowCount > 0 Then
                    ' The result is appended as a new table, so `_Data` keeps whatever tables it
                    ' already held. Each successful call adds one more table.
                    _Data.Tables.Add(MyQuery.Data)
                Else
                    ' No ticket lines were found, so the same query is rebuilt against
                    ' `Factura_Detalle` with identical columns, filters and ordering.
                    MyQuery.Clear()
                    With MyQuery
                        .Selected(New TField("F", "Articulo_Id"))
                        .Selected(New TField("A", "Articulo_Nombre"))
                        .Selected(New TField("F", "Detalle_Cantidad"))
                        .Selected(New TField("B", "AxB_Posicion_A1"))
                        .Selected(New TField("B", "AxB_Posicion_A2"))
                        .Selected(New TField("B", "AxB_Posicion_A3"))
                        .From(New TFrom("Factura_Detalle", "F", True))
                        .From(New TFrom("Articulo_Info", "A", True))
                        .From(New TFrom("Articulo_x_Bodega", "B", True))
                        .Where(New TField("F", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                        .Where(New TField("F", "TipoDoc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.TipoDoc_id))
                        .Where(New TField("F", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                        .Where(New TField("F", "Caja_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Caja_Id))
                        .Where(New TField("F", "Bodega_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Id))
                        .Where(New TField("F", "Factura_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Factura_Id))
                        .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                        .Where(New TField("A", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))

                        .Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("F", "Emp_Id"))
                        .Where(New TField("B", "Suc_Id"), OperadoresFiltros.Igual, New TField("F", "Suc_Id"))
                        .Where(New TField("B", "Bodega_Id"), OperadoresFiltros.Igual, New TField("F", "Bodega_Id"))
                        .Where(New TField("B", "Articulo_Id"), OperadoresFiltros.Igual, New TField("F", "Articulo_Id"))

                        .OrdenBy("B", "AxB_Posicion_A1", TipoOrden.Ascendente)
                        .OrdenBy("B", "AxB_Posicion_A2", TipoOrden.Ascendente)
                        .OrdenBy("B", "AxB_Posicion_A3", TipoOrden.Ascendente)
                    End With

                    If MyQuery.Open Then
                        If MyQuery.RowCount > 0 Then
                            _Data.Tables.Add(MyQuery.Data)
                        Else
                            ' Neither detail table has matching lines. This is reported as an
                            ' error rather than as an empty success.
                            Throw New Exception("No hay valores de despacho")
                        End If
                    Else
                        Throw New Exception(MyQuery.MSG_Error)
                    End If
                End If
            Else
                Throw New Exception(MyQuery.MSG_Error)
            End If
            ' Reached only after exactly one table has been added to `_Data`.
            Return True
        Catch ex As Exception
            Save_Msg(Me, ex.Message, "Consultar_Datos_Despacho_Facturacion")
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

End Class
