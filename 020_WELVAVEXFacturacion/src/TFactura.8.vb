' Loads the detail lines of one sale, plus its related tables, into the class's shared DataSet
' `_Data`. Each function builds a union of two queries over the same detail table: one for lines
' flagged with serials and one for lines without, the second ordered by article name. Ticket
' detail tables are queried first. Only when that union opens with zero rows are the queries
' cleared and rebuilt against the invoice detail tables. On success the union becomes the
' "Detalle" table and the Cargar_* helpers add their tables; on failure the error goes to Save_Msg
' and `_MsgError` and the function returns False.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports Welvavex.Parametros
Imports WELVAVEX.MENSAJES

Partial Public Class TFactura
    Inherits TManagerTable
#Region " Declaraciones "
#End Region

    ''' <summary>
    ''' Returns True after filling `_Data` from either the ticket or the invoice detail tables, and
    ''' False when a union fails to open or anything throws. The Boolean passed to every Cargar_*
    ''' helper records which source was used: True after falling back to the invoice tables, False
    ''' when ticket rows were found.
    ''' </summary>
    Public Function List_Factura_ApartadoEncabezado() As Boolean

        Try

            Dim Qr_Tiquetes As New TQuery(_Transaccion.Conexion)
            Dim Qr_Facturas As New TQuery(_Transaccion.Conexion)
            ' The union combines the serial and non-serial queries into one result, so both kinds
            ' of line end up in the single "Detalle" table.
            Dim Qr_Generales As New TUnion(_Transaccion.Conexion)
            Dim Qr_Exists As New TExists(_Transaccion.Conexion)


            Dim Dt_Impuestos As DataTable = Nothing
            Dim Dt_TarImp_Det As DataTable = Nothing
            Dim Dt_Facturas_Imp As DataTable = Nothing
            Dim Dt_Descuentos As DataTable = Nothing
            Dim Dt_Series As DataTable = Nothing
            Dim Dt_Encabezados As DataTable = Nothing
            Dim Dt_Promociones As DataTable = Nothing

            ' The detail query is generated over Ticket_Detalle and Articulo_Info; the fields
            ' below filter on alias A and order by B.Articulo_Nombre.
            Call List_Detail_GenerarQuery(Qr_Tiquetes, "Ticket_Detalle", "Articulo_Info")
            Qr_Tiquetes.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

            ' The company parameters are loaded with the current `_Cols.Emp_Id`. If Load returns
            ' False, the serial query keeps no EXISTS restriction on this first attempt.
            Dim KceParam As New TParametrosEmpresa(_Transaccion.Conexion)
            If KceParam.Load(_Cols.Emp_Id) Then
                If KceParam.Param.CargarGarantiasVencidas = False Then
                    ' The EXISTS subquery is correlated on company, document type, branch,
                    ' register, invoice and article. A serial line therefore qualifies only if a
                    ' serial row for that same line meets the date test.
                    Qr_Exists.From(New TFrom("Ticket_Detalle_Serie", "E", True))
                    Qr_Exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Qr_Exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                    Qr_Exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                    Qr_Exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                    Qr_Exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                    Qr_Exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                    ' This keeps serial rows whose Detalle_Fecha plus Detalle_DiasGarantia falls
                    ' before the current moment. Example: a date 40 days ago with 30 warranty days
                    ' sums to 10 days ago, which is earlier than now, so the row matches. A date
                    ' 10 days ago with 30 days sums to 20 days ahead, so it does not.
                    Qr_Exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.Menor, New TValue(Now))
                    Qr_Tiquetes.AndExits(Qr_Exists)
                End If
            End If


            ' The second query uses the same generator and source tables but takes only lines
            ' without serials.
            Call List_Detail_GenerarQuery(Qr_Facturas, "Ticket_Detalle", "Articulo_Info")
            Qr_Facturas.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))
            Qr_Facturas.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

            Qr_Generales.AddSql(Qr_Tiquetes)
            Qr_Generales.AddSql(Qr_Facturas)

            ' Whether the ticket query failed or returned rows decides the path. A failed open
            ' returns False at once, with no fallback to the invoice tables.
            If Qr_Generales.Open() Then


                ' Zero ticket rows is the only case that triggers the invoice-table retry.
                If Qr_Generales.RowCount = 0 Then
                    ' All four builders are cleared so that the ticket-table sources, filters and
                    ' EXISTS conditions are not carried into the rebuilt queries or union.
                    Qr_Generales.Clear()
                    Qr_Tiquetes.Clear()
                    Qr_Facturas.Clear()
                    Qr_Exists.Clear()


                    ' The same two-query shape is rebuilt against Factura_Detalle, with
                    ' Factura_Detalle_Serie used for the EXISTS check.
                    Call List_Detail_GenerarQuery(Qr_Tiquetes, "Factura_Detalle", "Articulo_Info")
                    Qr_Tiquetes.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

                    ' `KceParam.Param` is read here without re-checking the result of Load above.
                    If KceParam.Param.CargarGarantiasVencidas = False Then
                        Qr_Exists.From(New TFrom("Factura_Detalle_Serie", "E", True))
                        Qr_Exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                        Qr_Exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                        Qr_Exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                        Qr_Exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                        Qr_Exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                        Qr_Exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                        Qr_Exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.Menor, New TValue(Now))
                        Qr_Tiquetes.AndExits(Qr_Exists)
                    End If

                    Call List_Detail_GenerarQuery(Qr_Facturas, "Factura_Detalle", "Articulo_Info")
                    Qr_Facturas.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))
                    Qr_Facturas.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                    Qr_Generales.AddSql(Qr_Tiquetes)
                    Qr_Generales.AddSql(Qr_Facturas)

                    ' If this second union opens with zero rows, the method still succeeds and
                    ' `_Eof` becomes True.
                    If Qr_Generales.Open() Then
                        ' `_Eof` is set from the row count before Clear() and before the tables
                        ' are added.
                        _Eof = (Qr_Generales.RowCount <= 0)
                        Clear()
                        ' Callers find the union under the name "Detalle". The helper tables are
                        ' added only when their loader returns True, so any of them may be missing
                        ' from `_Data`.
                        Qr_Generales.Data.TableName = "Detalle"
                        _Data.Tables.Add(Qr_Generales.Data)
                        If Cargar_Impuestos(True, Dt_Impuestos) Then _Data.Tables.Add(Dt_Impuestos)
                        If Cargar_Descuentos(True, Dt_Descuentos) Then _Data.Tables.Add(Dt_Descuentos)
                        ' The serial loader also receives the expired-warranty parameter, so it
                        ' can apply the same rule as the EXISTS filter.
                        If Cargar_Series(True, Dt_Series, KceParam.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Dt_Series)
                        If Cargar_Encabezado(True, Dt_Encabezados) Then _Data.Tables.Add(Dt_Encabezados)
                        If Cargar_Promociones(True, Dt_Promociones) Then _Data.Tables.Add(Dt_Promociones)
                        ' On success the previous error text is emptied and `_Cols` is
                        ' reinitialized.
                        _MsgError = ""

                        _Cols.Initialize()
                        Return True
                    Else
                        ' The failure is logged under the tag "List_Detail" and copied into
                        ' `_MsgError` for the caller.
                        Call Save_Msg(Me, Qr_Generales.MSG_Error, "List_Detail")
                        _MsgError = Qr_Generales.MSG_Error
                        Return False
                    End If


                Else


                    ' This branch is reached only when the ticket union returned rows, so `_Eof`
                    ' is False here for any positive count.
                    _Eof = (Qr_Generales.RowCount <= 0)
                    Clear()
                    Qr_Generales.Data.TableName = "Detalle"
                    _Data.Tables.Add(Qr_Generales.Data)
                    ' False tells each helper that the ticket tables were the source.
                    If Cargar_Impuestos(False, Dt_Impuestos) Then _Data.Tables.Add(Dt_Impuestos)
                    If Cargar_Descuentos(False, Dt_Descuentos) Then _Data.Tables.Add(Dt_Descuentos)
                    If Cargar_Series(False, Dt_Series, KceParam.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Dt_Series)
                    If Cargar_Encabezado(False, Dt_Encabezados) Then _Data.Tables.Add(Dt_Encabezados)
                    If Cargar_Promociones(False, Dt_Promociones) Then _Data.Tables.Add(Dt_Promociones)
                    _MsgError = ""

                    _Cols.Initialize()
                    Return True
                End If

            Else
                ' A failed first open is logged the same way as a failed retry.
                Call Save_Msg(Me, Qr_Generales.MSG_Error, "List_Detail")
                _MsgError = Qr_Generales.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' Any exception is logged with its message and source. The method then returns False
            ' instead of propagating the exception.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function

    ''' <summary>
    ''' Has the same body as List_Factura_ApartadoEncabezado: ticket tables first, invoice tables
    ''' when no ticket rows come back, and the same helper tables, flags, error handling and return
    ''' values.
    ''' </summary>
    Public Function List_Factura_Apartado() As Boolean

        Try

            Dim Qr_Tiquetes As New TQuery(_Transaccion.Conexion)
            Dim Qr_Facturas As New TQuery(_Transaccion.Conexion)
            Dim Qr_Generales As New TUnion(_Transaccion.Conexion)
            Dim Qr_Exists As New TExists(_Transaccion.Conexion)


            Dim Dt_Impuestos As DataTable = Nothing
            Dim Dt_TarImp_Det As DataTable = Nothing
            Dim Dt_Facturas_Imp As DataTable = Nothing
            Dim Dt_Descuentos As DataTable = Nothing
            Dim Dt_Series As DataTable = Nothing
            Dim Dt_Encabezados As DataTable = Nothing
            Dim Dt_Promociones As DataTable = Nothing

            ' Serial lines from Ticket_Detalle joined to Articulo_Info come first in the union.
            Call List_Detail_GenerarQuery(Qr_Tiquetes, "Ticket_Detalle", "Articulo_Info")
            Qr_Tiquetes.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

            ' When parameters fail to load, the ticket serial query runs without the warranty
            ' EXISTS filter.
            Dim KceParam As New TParametrosEmpresa(_Transaccion.Conexion)
            If KceParam.Load(_Cols.Emp_Id) Then
                If KceParam.Param.CargarGarantiasVencidas = False Then
                    Qr_Exists.From(New TFrom("Ticket_Detalle_Serie", "E", True))
                    Qr_Exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                    Qr_Exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                    Qr_Exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                    Qr_Exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                    Qr_Exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                    Qr_Exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                    Qr_Exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.Menor, New TValue(Now))
                    Qr_Tiquetes.AndExits(Qr_Exists)
                End If
            End If


            Call List_Detail_GenerarQuery(Qr_Facturas, "Ticket_Detalle", "Articulo_Info")
            Qr_Facturas.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))
            Qr_Facturas.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

            Qr_Generales.AddSql(Qr_Tiquetes)
            Qr_Generales.AddSql(Qr_Facturas)

            ' A failed open here returns False without trying the invoice tables.
            If Qr_Generales.Open() Then


                ' An empty ticket result causes every builder to be cleared and rebuilt over
                ' Factura_Detalle and Factura_Detalle_Serie.
                If Qr_Generales.RowCount = 0 Then
                    Qr_Generales.Clear()
                    Qr_Tiquetes.Clear()
                    Qr_Facturas.Clear()
                    Qr_Exists.Clear()


                    Call List_Detail_GenerarQuery(Qr_Tiquetes, "Factura_Detalle", "Articulo_Info")
                    Qr_Tiquetes.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(True))

                    If KceParam.Param.CargarGarantiasVencidas = False Then
                        Qr_Exists.From(New TFrom("Factura_Detalle_Serie", "E", True))
                        Qr_Exists.Where(New TField("E", "Emp_id"), OperadoresFiltros.Igual, New TField("A", "Emp_id"))
                        Qr_Exists.Where(New TField("E", "Tipodoc_id"), OperadoresFiltros.Igual, New TField("A", "TipoDoc_id"))
                        Qr_Exists.Where(New TField("E", "Suc_id"), OperadoresFiltros.Igual, New TField("A", "Suc_id"))
                        Qr_Exists.Where(New TField("E", "Caja_id"), OperadoresFiltros.Igual, New TField("A", "Caja_id"))
                        Qr_Exists.Where(New TField("E", "Factura_id"), OperadoresFiltros.Igual, New TField("A", "Factura_id"))
                        Qr_Exists.Where(New TField("E", "Articulo_id"), OperadoresFiltros.Igual, New TField("A", "Articulo_id"))
                        Qr_Exists.Where(New TExpOperation(New TField("E", "Detalle_Fecha"), OperacionExp.Suma, New TField("E", "Detalle_DiasGarantia")), OperadoresFiltros.Menor, New TValue(Now))
                        Qr_Tiquetes.AndExits(Qr_Exists)
                    End If

                    Call List_Detail_GenerarQuery(Qr_Facturas, "Factura_Detalle", "Articulo_Info")
                    Qr_Facturas.Where(New TField("A", "Detalle_Tiene_Serie"), OperadoresFiltros.Igual, New TValue(False))
                    Qr_Facturas.OrdenBy(New TField("B", "Articulo_Nombre"), TipoOrden.Ascendente)

                    Qr_Generales.AddSql(Qr_Tiquetes)
                    Qr_Generales.AddSql(Qr_Facturas)

                    If Qr_Generales.Open() Then
                        ' A successful but empty invoice result still returns True, with `_Eof`
                        ' set to True.
                        _Eof = (Qr_Generales.RowCount <= 0)
                        Clear()
                        Qr_Generales.Data.TableName = "Detalle"
                        _Data.Tables.Add(Qr_Generales.Data)
                        If Cargar_Impuestos(True, Dt_Impuestos) Then _Data.Tables.Add(Dt_Impuestos)
                        If Cargar_Descuentos(True, Dt_Descuentos) Then _Data.Tables.Add(Dt_Descuentos)
                        If Cargar_Series(True, Dt_Series, KceParam.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Dt_Series)
                        If Cargar_Encabezado(True, Dt_Encabezados) Then _Data.Tables.Add(Dt_Encabezados)
                        If Cargar_Promociones(True, Dt_Promociones) Then _Data.Tables.Add(Dt_Promociones)
                        _MsgError = ""

                        _Cols.Initialize()
                        Return True
                    Else
                        Call Save_Msg(Me, Qr_Generales.MSG_Error, "List_Detail")
                        _MsgError = Qr_Generales.MSG_Error
                        Return False
                    End If


                Else


                    ' Rows came from the ticket tables, so every Cargar_* helper below receives
                    ' False.
                    _Eof = (Qr_Generales.RowCount <= 0)
                    Clear()
                    Qr_Generales.Data.TableName = "Detalle"
                    _Data.Tables.Add(Qr_Generales.Data)
                    If Cargar_Impuestos(False, Dt_Impuestos) Then _Data.Tables.Add(Dt_Impuestos)
                    If Cargar_Descuentos(False, Dt_Descuentos) Then _Data.Tables.Add(Dt_Descuentos)
                    If Cargar_Series(False, Dt_Series, KceParam.Param.CargarGarantiasVencidas) Then _Data.Tables.Add(Dt_Series)
                    If Cargar_Encabezado(False, Dt_Encabezados) Then _Data.Tables.Add(Dt_Encabezados)
                    If Cargar_Promociones(False, Dt_Promociones) Then _Data.Tables.Add(Dt_Promociones)
                    _MsgError = ""

                    _Cols.Initialize()
                    Return True
                End If

            Else
                Call Save_Msg(Me, Qr_Generales.MSG_Error, "List_Detail")
                _MsgError = Qr_Generales.MSG_Error
                Return False
            End If

        Catch ex As Exception
            ' The exception message is stored in `_MsgError` and the method returns False.
            Call Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try


    End Function
End Class
