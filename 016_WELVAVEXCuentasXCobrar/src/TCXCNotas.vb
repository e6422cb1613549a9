' Stores and reads CxC_Notas rows, writing each note with its numbered accounting lines in
' CxC_DetallenotasCuentas, a link row in CxC_DetalleDocumentos to the invoice it is applied
' against, and the resulting changes to that invoice's balance and the customer's Saldo_Acreedor.
' _Cols holds the single current record that the write methods read and Record_Load fills, while
' the inherited _Data tables supply the detail rows. Insertar_Notas_CxC must run before Insert, so
' that the customer ID, due date, account IDs and origin invoice are resolved before Insert opens
' the transaction. Insert_Notas is a separate path that takes the invoice number from a Devolucion
' table and does all its work on the _Transaccion connection. Insert and Insert_Notas turn every
' failed step into an exception, so the catch rolls the transaction back and leaves the reason in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES.Metodos


Public Class TCXCNotas
    Inherits TManagerTable

    ''' <summary>
    ''' Current note record. Insert, Modify, Remove and the list filters read their key and column
    ''' values from it, and Record_Load overwrites it from the first result row.
    ''' </summary>
    Private _Cols As New TRegCxCNotas
    ''' <summary>
    ''' Second transaction whose connection is used for the customer, catalogue and invoice lookups
    ''' and updates in Insert and Insertar_Notas_CxC. Only the two-argument constructor sets it.
    ''' </summary>
    Private _Transaccion_FAS As TTransaction
    ''' <summary>
    ''' Invoice number the note is applied against. Only Insertar_Notas_CxC sets it, so a direct
    ''' call to Insert uses whatever value a previous call left, or Nothing.
    ''' </summary>
    Private _Fact_Origen As String


    ''' <summary>
    ''' With this constructor _Transaccion_FAS stays Nothing, so it only fits the methods that use
    ''' the base _Transaccion: Modify, Remove, the list methods and Insert_Notas.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)

        MyBase.New(pConexion)

    End Sub

    ''' <summary>
    ''' Use this constructor before calling Insertar_Notas_CxC or Insert, because both reach
    ''' _Transaccion_FAS.Conexion.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico, ByVal pTransaccion_FAS As TTransaction)

        MyBase.New(pConexion)

        _Transaccion_FAS = pTransaccion_FAS

    End Sub


    ''' <summary>
    ''' Setting the property replaces the whole record object, so a reference to the old
    ''' TRegCxCNotas taken earlier is no longer the one these methods read.
    ''' </summary>
    Public Property Col() As TRegCxCNotas
        Get
            Return _Cols
        End Get
        Set(ByVal Value As TRegCxCNotas)
            _Cols = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes the note header and its accounting lines, adds the note amount to the customer's
    ''' Saldo_Acreedor, and, when the origin invoice has a positive balance, links the note to it
    ''' and lowers both balances. Everything runs after BeginTransaction, and the catch calls
    ''' RollBack on _Transaccion. Call it through Insertar_Notas_CxC, because _Cols.Cliente and the
    ''' CuentaConta column must already hold resolved IDs.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Dim Ins As TInsert
        Dim Up As TUpdate
        Dim Consec As Integer
        Dim Query As TQuery
        Dim Rw As DataRow
        Dim Saldo_Factura As Double
        Dim Saldo_Nuevo As Double
        Dim Estado_Factura As Integer
        Dim Estado_Nota As Integer

        Try

            Ins = New TInsert(_Transaccion.Conexion)
            _Transaccion.BeginTransaction()

            Ins.Table = "CxC_Notas"
            Ins.Into("Empresa", New TValue(_Cols.Empresa))
            Ins.Into("Tipo", New TValue(_Cols.Tipo))
            Ins.Into("Numero", New TValue(_Cols.Numero))
            Ins.Into("Cliente", New TValue(_Cols.Cliente))
            Ins.Into("Fecha", New TValue(_Cols.Fecha))
            Ins.Into("Vencimiento", New TValue(_Cols.Vencimiento))
            Ins.Into("Usuario", New TValue(_Cols.Usuario))
            Ins.Into("Monto", New TValue(_Cols.Monto))
            Ins.Into("Saldo", New TValue(_Cols.Saldo))
            Ins.Into("Concepto", New TValue(_Cols.Concepto))
            Ins.Into("Estado", New TValue(_Cols.Estado))
            Ins.Into("Moneda", New TValue(_Cols.Moneda))
            Ins.Into("Sucursal", New TValue(_Cols.Sucursal))
            Ins.Into("CreacionLocal", New TValue(_Cols.CreacionLocal))
            Ins.Into("CopiasPrint", New TValue(_Cols.CopiasPrint))
            Ins.Into("State", New TValue(_Cols.State))
            Ins.Into("FechaCierre", New TValue(_Cols.FechaCierre))
            ' tramite is always stored as -1, whatever _Cols.tramite holds.
            Ins.Into("tramite", New TValue(-1))
            Ins.Into("Pendiente", New TValue(_Cols.Pendiente))
            Ins.Into("ImpVentas", New TValue(_Cols.ImpVentas))
            Ins.Into("Subtotal", New TValue(_Cols.Subtotal))
            Ins.Into("Descuento", New TValue(_Cols.Descuento))
            Ins.Into("id_tipodoc", New TValue(_Cols.tipodoc))
            Ins.Into("FechaTransaccion", New TValue(_Cols.FechaTransaccion))
            Ins.Into("TramiteCad", New TValue(_Cols.TramiteCad))
            Ins.Into("TipoReversion", New TValue(_Cols.TipoReversion))
            Ins.Into("FechaReversion", New TValue(_Cols.FechaReversion))
            Ins.Into("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            If Not Ins.Execute() Then

                ' Each failed execute becomes an exception so that control lands in the catch,
                ' which rolls back the header already written.
                Throw New Exception(Ins.MSG_Error)

            End If

            Consec = 1

            ' DataTableCollection returns Nothing for an unknown table name, so without a
            ' Detalle_Conta table the loop fails with a null reference and the whole insert is
            ' rolled back.
            For Each Rw In Data.Tables("Detalle_Conta").Rows

                Ins.Clear()
                Ins.Table = "CxC_DetallenotasCuentas"
                Ins.Into("Empresa", New TValue(_Cols.Empresa))
                Ins.Into("TipoDocumento", New TValue(_Cols.Tipo))
                Ins.Into("NumDocumento", New TValue(_Cols.Numero))
                Ins.Into("NumLinea", New TValue(Consec))
                Ins.Into("CuentaConta", New TValue(Rw("CuentaConta")))
                Ins.Into("Monto", New TValue(Rw("Monto")))
                Ins.Into("Credito", New TValue(Rw("Credito")))
                Ins.Into("Descripcion", New TValue(Rw("Descripcion")))
                ' The line's update date comes from each row's Actualizacion column, not from the
                ' header's date.
                Ins.Into("Fecha_Actualizacion", New TValue(Rw("Actualizacion")))


                If Not Ins.Execute() Then

                    Throw New Exception(Ins.MSG_Error)

                End If
                Consec += 1
            Next

            'Actualizamos Cuentas 

            Up = New TUpdate(_Transaccion_FAS.Conexion)
            ' The customer row is matched by Empresa and its ID, which Obtener_Cliente_CXC copied
            ' into _Cols.Cliente from the customer Numero.
            Up.Table = "cxc_Clientes"
            ' The new value is computed in SQL from the stored column, so it is added to rather
            ' than overwritten. A Saldo_Acreedor of 1000 and a note of 200 give 1200.
            Up.SetValue("Saldo_Acreedor", New TExpOperation(New TField("Saldo_Acreedor"), OperacionExp.Suma, New TValue(_Cols.Monto)))
            Up.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Up.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))
            If Not Up.Execute Then
                Throw New Exception(Up.MSG_Error)
            End If

            'Actualizamos las Facturas

            Query = New TQuery(_Transaccion_FAS.Conexion)
            ' The balance is read with its sign, so a stored -250 stays -250.
            ' The check below therefore passes only for a positive balance.
            Query.Selected(New TField("Saldo"))
            Query.From(New TFrom("CxC_Facturas", True))
            Query.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Query.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(TipoDocumento.Facturas))
            ' _Fact_Origen must match the invoice Numero exactly. When no row matches, the links
            ' and balance updates are skipped and the note still commits.
            Query.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Fact_Origen))

            If Query.Open Then

                If Query.RowCount > 0 Then

                    ' CType on a DBNull Saldo throws, which rolls the whole note back.
                    Saldo_Factura = CType(Query.Data.Rows(0)("Saldo"), Double)

                    ' For an invoice balance of 500 and a note of 200 the new balance is 300. A
                    ' note larger than the balance gives a negative value here.
                    Saldo_Nuevo = Saldo_Factura - _Cols.Monto

                    ' A zero or negative invoice balance skips the link row and both balance
                    ' updates, leaving only the header, the lines and the customer increase.
                    If Saldo_Factura > 0 Then
                        'Insertamos el detalle del docuemento
                        Ins.Clear()
                        Ins.Table = "CxC_DetalleDocumentos"

                        Ins.Into("id_empresa", New TValue(_Cols.Empresa))
                        ' The link is filed with parent type Devoluciones rather than _Cols.Tipo.
                        Ins.Into("TipoDocPadre", New TValue(TipoDocumento.Devoluciones))
                        Ins.Into("NumDocPadre", New TValue(_Cols.Numero))
                        Ins.Into("TipoDocDetalle", New TValue(TipoDocumento.Facturas))
                        Ins.Into("NumDocDetalle", New TValue(_Fact_Origen))
                        Ins.Into("Fecha", New TValue(Now))
                        ' The payment is recorded from the note's Monto, the same amount by
                        ' which the new balance above was reduced.
                        Ins.Into("Abono", New TValue(_Cols.Monto))
                        ' This row is written before the near-zero check below, so for a remainder
                        ' of 0.5 it records 0.5 while the invoice and note later receive 0.
                        Ins.Into("Saldo_DocDetalle", New TValue(Saldo_Nuevo))
                        ' The currency on the link row is fixed at 1 and does not follow
                        ' _Cols.Moneda.
                        Ins.Into("Moneda_DocDetalle", New TValue(1))
                        Ins.Into("Fecha_Actualizacion", New TValue(Now))

                        If Not Ins.Execute() Then

                            Throw New Exception(Ins.MSG_Error)

                        End If

                        ' Defaults for a partial application: the note gets estado 3 and the
                        ' invoice estado is left unchanged.
                        Estado_Nota = 3
                        Estado_Factura = 0
                        ' Remainders of 1 or less count as settled. A balance of 200.5 minus a
                        ' note of 200 leaves 0.5, which becomes 0, marks the note Aplicado and
                        ' gives the invoice estado 4.
                        If Saldo_Nuevo <= 1 Then
                            Saldo_Nuevo = 0
                            Estado_Nota = EstadoDocumento.Aplicado
                            Estado_Factura = 4
                        End If

                        Up.Clear()
                        ' The note's saldo receives the same Saldo_Nuevo that is written to the
                        ' invoice below.
                        Up.Table = "cxc_notas"
                        Up.SetValue("saldo", New TValue(Saldo_Nuevo))
                        Up.SetValue("estado", New TValue(Estado_Nota))
                        Up.Where(New TField("empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                        ' Because this filter uses the Devoluciones constant, the update only
                        ' finds the new note when _Cols.Tipo was that type.
                        Up.Where(New TField("tipo"), OperadoresFiltros.Igual, New TValue(TipoDocumento.Devoluciones))
                        Up.Where(New TField("numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))


                        If Not Up.Execute Then

                            Throw New Exception(Up.MSG_Error)

                        End If

                        Up.Clear()
                        Up.Table = "cxc_facturas"
                        Up.SetValue("saldo", New TValue(Saldo_Nuevo))
                        ' The invoice estado changes only when the balance reached exactly 0,
                        ' which after the clamp above means a remainder of 1 or less.
                        If Saldo_Nuevo = 0 Then
                            Up.SetValue("estado", New TValue(Estado_Factura))
                        End If
                        Up.Where(New TField("empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
                        Up.Where(New TField("tipo"), OperadoresFiltros.Igual, New TValue(TipoDocumento.Facturas))
                        Up.Where(New TField("numero"), OperadoresFiltros.Igual, New TValue(_Fact_Origen))


                        If Not Up.Execute Then

                            Throw New Exception(Up.MSG_Error)

                        End If

                    End If

                End If

            Else

                ' A failed invoice lookup aborts and rolls back the whole note, unlike a lookup
                ' that simply finds no invoice.
                Throw New Exception(Query.MSG_Error)

            End If

            ' The commit is reached only after every executed step has succeeded.
            _Transaccion.Commit()

            Return True

        Catch ex As Exception

            ' The error is logged first, then the transaction is rolled back, and the message is
            ' kept in _MsgError for the caller.
            Save_Msg(Me, ex.Message, "Insert")
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Overwrites every non-key column of the note matched by Empresa, Tipo and Numero. It runs
    ''' without opening a transaction, and the key columns are never changed. tramite is reset to -1
    ''' on every update.
    ''' </summary>
    Public Overrides Function Modify() As Boolean

        Try

            Dim Up As New TUpdate(_Transaccion.Conexion)

            Up.Table = "CxC_Notas"
            Up.SetValue("Cliente", New TValue(_Cols.Cliente))
            Up.SetValue("Fecha", New TValue(_Cols.Fecha))
            Up.SetValue("Vencimiento", New TValue(_Cols.Vencimiento))
            Up.SetValue("Usuario", New TValue(_Cols.Usuario))
            Up.SetValue("Monto", New TValue(_Cols.Monto))
            Up.SetValue("Saldo", New TValue(_Cols.Saldo))
            Up.SetValue("Concepto", New TValue(_Cols.Concepto))
            Up.SetValue("Estado", New TValue(_Cols.Estado))
            Up.SetValue("Moneda", New TValue(_Cols.Moneda))
            Up.SetValue("Sucursal", New TValue(_Cols.Sucursal))
            Up.SetValue("CreacionLocal", New TValue(_Cols.CreacionLocal))
            Up.SetValue("CopiasPrint", New TValue(_Cols.CopiasPrint))
            Up.SetValue("State", New TValue(_Cols.State))
            Up.SetValue("FechaCierre", New TValue(_Cols.FechaCierre))
            Up.SetValue("tramite", New TValue(-1))
            Up.SetValue("Pendiente", New TValue(_Cols.Pendiente))
            Up.SetValue("ImpVentas", New TValue(_Cols.ImpVentas))
            Up.SetValue("Subtotal", New TValue(_Cols.Subtotal))
            Up.SetValue("Descuento", New TValue(_Cols.Descuento))
            Up.SetValue("id_tipodoc", New TValue(_Cols.tipodoc))
            Up.SetValue("FechaTransaccion", New TValue(_Cols.FechaTransaccion))
            Up.SetValue("TramiteCad", New TValue(_Cols.TramiteCad))
            Up.SetValue("TipoReversion", New TValue(_Cols.TipoReversion))
            Up.SetValue("FechaReversion", New TValue(_Cols.FechaReversion))
            Up.SetValue("Fecha_Actualizacion", New TValue(_Cols.Actualizacion))

            Up.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Up.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Up.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If Up.Execute() Then

                Return True

            Else

                Save_Msg(Me, Up.MSG_Error, "Update")
                _MsgError = Up.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Update")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Deletes only the CxC_Notas row with the current key. Accounting lines and document links are
    ''' not touched by this method.
    ''' </summary>
    Public Overrides Function Remove() As Boolean

        Try

            Dim De As New TDelete(_Transaccion.Conexion)

            De.Table = "CxC_Notas"
            De.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            De.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            De.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If De.Execute Then

                Return True

            Else

                Save_Msg(Me, De.MSG_Error, "Remove")
                _MsgError = De.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Remove")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Looks up one note by the key held in _Cols. On a hit it stores the result in _Data and loads
    ''' it into _Cols through Record_Load. On a miss it sets _Eof, clears _Cols and returns False.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("A", "Empresa"))
            Query.Selected(New TField("A", "Tipo"))
            Query.Selected(New TField("A", "Numero"))
            Query.Selected(New TField("A", "Cliente"))
            Query.Selected(New TField("A", "Fecha"))
            Query.Selected(New TField("A", "Vencimiento"))
            Query.Selected(New TField("A", "Usuario"))
            Query.Selected(New TField("A", "Monto"))
            Query.Selected(New TField("A", "Saldo"))
            Query.Selected(New TField("A", "Concepto"))
            Query.Selected(New TField("A", "Estado"))
            Query.Selected(New TField("A", "Moneda"))
            Query.Selected(New TField("A", "Sucursal"))
            Query.Selected(New TField("A", "CreacionLocal"))
            Query.Selected(New TField("A", "CopiasPrint"))
            Query.Selected(New TField("A", "State"))
            Query.Selected(New TField("A", "FechaCierre"))
            Query.Selected(New TField("A", "tramite"))
            Query.Selected(New TField("A", "Pendiente"))
            Query.Selected(New TField("A", "ImpVentas"))
            Query.Selected(New TField("A", "Subtotal"))
            Query.Selected(New TField("A", "Descuento"))
            Query.Selected(New TField("A", "id_tipodoc"))
            Query.Selected(New TField("A", "FechaTransaccion"))
            Query.Selected(New TField("A", "TramiteCad"))
            Query.Selected(New TField("A", "TipoReversion"))
            Query.Selected(New TField("A", "FechaReversion"))
            Query.Selected(New TField("A", "Fecha_Actualizacion"))


            Query.From(New TFrom("CxC_Notas", "A", True))

            Query.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Query.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Query.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))

            If Query.Open Then

                If Query.RowCount > 0 Then

                    _Eof = False
                    Clear()
                    ' Record_Load reads _Data.Tables(0).Rows(0), so the result table has to be
                    ' added after Clear() and before that call.
                    _Data.Tables.Add(Query.Data)

                    Record_Load()
                    Return True

                Else

                    ' A missing note is reported with _Eof and a message but is not logged through
                    ' Save_Msg, unlike a failed query.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False

                End If

            Else

                Save_Msg(Me, Query.MSG_Error, "ListKey")
                _MsgError = Query.MSG_Error
                Return False

            End If

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Uses the same key filter as ListKey but returns True even for zero rows, reporting emptiness
    ''' only through _Eof. It leaves _Cols initialized instead of loaded, so callers read the rows
    ''' from _Data.
    ''' </summary>
    Public Overrides Function List(ByVal Param As AccesoTablas.ParamFilter) As Boolean

        Try

            Dim Query As New TQuery(_Transaccion.Conexion)


            Query.Selected(New TField("A", "Empresa"))
            Query.Selected(New TField("A", "Tipo"))
            Query.Selected(New TField("A", "Numero"))
            Query.Selected(New TField("A", "Cliente"))
            Query.Selected(New TField("A", "Fecha"))
            Query.Selected(New TField("A", "Vencimiento"))
            Query.Selected(New TField("A", "Usuario"))
            Query.Selected(New TField("A", "Monto"))
            Query.Selected(New TField("A", "Saldo"))
            Query.Selected(New TField("A", "Concepto"))
            Query.Selected(New TField("A", "Estado"))
            Query.Selected(New TField("A", "Moneda"))
            Query.Selected(New TField("A", "Sucursal"))
            Query.Selected(New TField("A", "CreacionLocal"))
            Query.Selected(New TField("A", "CopiasPrint"))
            Query.Selected(New TField("A", "State"))
            Query.Selected(New TField("A", "FechaCierre"))
            Query.Selected(New TField("A", "tramite"))
            Query.Selected(New TField("A", "Pendiente"))
            Query.Selected(New TField("A", "ImpVentas"))
            Query.Selected(New TField("A", "Subtotal"))
            Query.Selected(New TField("A", "Descuento"))
            Query.Selected(New TField("A", "id_tipodoc"))
            Query.Selected(New TField("A", "FechaTransaccion"))
            Query.Selected(New TField("A", "TramiteCad"))
            Query.Selected(New TField("A", "TipoReversion"))
            Query.Selected(New TField("A", "FechaReversion"))
            Query.Selected(New TField("A", "Fecha_Actualizacion"))

            Query.From(New TFrom("CxC_Notas", "A", True))

            Query.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Query.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
            Query.Where(New TField("A", "Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Numero))


            If Query.Open Then

                ' Zero rows set _Eof to True while the method still succeeds.
                _Eof = Query.RowCount <= 0
                Clear()
                _Data.Tables.Add(Query.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True

            Else

                Save_Msg(Me, Query.MSG_Error, "List")
                _MsgError = Query.MSG_Error
                Return False

            End If


        Catch ex As Exception

            Save_Msg(Me, ex.Message, "List")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Entry point for Insert. The steps must run in this order: Obtener_Cliente_CXC swaps the
    ''' customer Numero in _Cols.Cliente for its ID and extends Vencimiento, Obtener_ID_Cuentas
    ''' resolves the account IDs, and only then does Insert open the transaction. Each step leaves
    ''' its own reason in _MsgError when it returns False.
    ''' </summary>
    Public Function Insertar_Notas_CxC(ByVal pFactura_Origen As String) As Boolean

        Try

            _Fact_Origen = pFactura_Origen

            'Verificamos que el cliente exsita en Cxc
            If Not Obtener_Cliente_CXC() Then

                Return False

            End If

            'Obtenemos los id de las cuentas

            If Not Obtener_ID_Cuentas() Then

                Return False

            End If

            'Insertamos los registros
            If Not Insert() Then

                Return False

            End If

            Return True

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Insertar_Notas_CxC")
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Fully applies a note to the invoice named in the Devolucion table. The note is stored with
    ''' Saldo 0 and state Aplicado, its accounting lines are written, a link row is added, the
    ''' invoice balance and estado are updated and the customer's Saldo_Acreedor and movement dates
    ''' are changed. Every step uses the _Transaccion connection and is rolled back together on
    ''' failure.
    ''' </summary>
    Public Function Insert_Notas() As Boolean
        Dim Ins As TInsert
        Dim Up As TUpdate
        Dim Consec As Integer
        Dim Rw, Rw_Det_Conta As DataRow
        Dim str_Factura As String
        Dim Query As TQuery
        Dim Abono_Factura As Double

        Try

            Ins = New TInsert(_Transaccion.Conexion)
            _Transaccion.BeginTransaction()

            Ins.Table = "CxC_Notas"
            Ins.Into("Empresa", New TValue(_Cols.Empresa))
            Ins.Into("Tipo", New TValue(_Cols.Tipo))
            Ins.Into("Numero", New TValue(_Cols.Numero))
            Ins.Into("Cliente", New TValue(_Cols.Cliente))
            ' Only the date part of Fecha is stored, so a time of day on _Cols.Fecha is dropped.
            Ins.Into("Fecha", New TValue(_Cols.Fecha.Date))
            Ins.Into("Vencimiento", New TValue(_Cols.Vencimiento))
            Ins.Into("Usuario", New TValue(_Cols.Usuario))
            Ins.Into("Monto", New TValue(_Cols.Monto))
            ' Saldo and both state columns are fixed here regardless of _Cols, because this path
            ' treats the note as fully applied.
            Ins.Into("Saldo", New TValue(0))
            Ins.Into("Concepto", New TValue(_Cols.Concepto))
            Ins.Into("Estado", New TValue(EstadoDocumento.Aplicado))
            Ins.Into("Moneda", New TValue(_Cols.Moneda))
            Ins.Into("Sucursal", New TValue(_Cols.Sucursal))
            Ins.Into("CreacionLocal", New TValue(_Cols.CreacionLocal))
            Ins.Into("CopiasPrint", New TValue(_Cols.CopiasPrint))
            Ins.Into("State", New TValue(EstadoDocumento.Aplicado))
            Ins.Into("tramite", New TValue(-1))
            Ins.Into("Pendiente", New TValue(_Cols.Pendiente))
            Ins.Into("ImpVentas", New TValue(_Cols.ImpVentas))
            Ins.Into("Subtotal", New TValue(_Cols.Subtotal))
            Ins.Into("Descuento", New TValue(_Cols.Descuento))
            Ins.Into("id_tipodoc", New TValue(_Cols.tipodoc))


            If Not Ins.Execute() Then

                Throw New Exception(Ins.MSG_Error)

            End If

            Consec = 1

            For Each Rw_Det_Conta In Data.Tables("Detalle_Conta").Rows

                Ins.Clear()
                Ins.Table = "cxc_DetalleNotasCuentas"
                Ins.Into("Empresa", New TValue(_Cols.Empresa))
                Ins.Into("TipoDocumento", New TValue(_Cols.Tipo))
                Ins.Into("NumDocumento", New TValue(_Cols.Numero))
                Ins.Into("NumLinea", New TValue(Consec))
                Ins.Into("CuentaConta", New TValue(Rw_Det_Conta("CuentaConta")))
                Ins.Into("Monto", New TValue(Rw_Det_Conta("Monto")))
                Ins.Into("Credito", New TValue(Rw_Det_Conta("Credito")))
                Ins.Into("Descripcion", New TValue(Rw_Det_Conta("Descripcion")))
                Ins.Into("Fecha_Actualizacion", New TValue(Rw_Det_Conta("Actualizacion")))


                If Not Ins.Execute() Then

                    Throw New Exception(Ins.MSG_Error)

                End If
                Consec += 1
            Next

            ' Only the first Devolucion row is read, and a missing table or empty table throws and
            ' rolls back.
            Rw = _Data.Tables("Devolucion").Rows(0)

            ' The invoice number is built as branch, register and invoice ID joined by dashes, so
            ' 1, 2 and 345 give "1-2-345".
            str_Factura = Rw("Suc_Factura") & "-" & Rw("Caja_Factura") & "-" & Rw("Factura_Id")

            Query = New TQuery(_Transaccion.Conexion)

            Query.Selected(New TField("Saldo"))
            Query.From(New TFrom("cxc_facturas", True))
            Query.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Query.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(TipoDocumento.Facturas))
            Query.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(str_Factura))

            Abono_Factura = 0

            If Not Query.Open Then

                Throw New Exception(Query.MSG_Error)

            End If

            If Query.RowCount > 0 Then

                Abono_Factura = CType(Query.Data.Rows(0)("Saldo"), Double)

                ' Both values are rounded to 2 decimals before subtracting. A balance of 150.456
                ' and a note of 50.004 give 150.46 - 50.00 = 100.46, and a note larger than the
                ' balance gives a negative result.
                Abono_Factura = Math.Round(Abono_Factura, 2) - Math.Round(_Cols.Monto, 2)

            Else

                ' Unlike Insert, a missing invoice aborts and rolls back the whole note.
                Throw New Exception("La factura no existe en CXC")

            End If

            'Insertamos el detalle del docuemento

            Ins.Clear()
            Ins.Table = "cxc_DetalleDocumentos"

            Ins.Into("id_Empresa", New TValue(_Cols.Empresa))
            ' The link row's parent type follows _Cols.Tipo here, not a fixed type.
            Ins.Into("TipoDocPadre", New TValue(_Cols.Tipo))
            Ins.Into("NumDocPadre", New TValue(_Cols.Numero))
            Ins.Into("TipoDocDetalle", New TValue(TipoDocumento.Facturas))
            Ins.Into("NumDocDetalle", New TValue(str_Factura))
            Ins.Into("Saldo_DocDetalle", New TValue(Abono_Factura))
            Ins.Into("Abono", New TValue(_Cols.Monto))
            Ins.Into("Fecha", New TValue(Now))
            Ins.Into("Moneda_DocDetalle", New TValue(1))


            If Not Ins.Execute() Then

                Throw New Exception(Ins.MSG_Error)

            End If

            'Actualizamos la factura

            Up = New TUpdate(_Transaccion.Conexion)

            Up.Table = "cxc_Facturas"
            Up.SetValue("Saldo", New TValue(Abono_Factura))
            ' Only an exact zero balance gives estado 4. Any other result, negative ones included,
            ' gives 3, with no one-unit tolerance as in Insert.
            If Abono_Factura = 0 Then
                Up.SetValue("Estado", New TValue(4))
            Else
                Up.SetValue("Estado", New TValue(3))
            End If
            Up.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Up.Where(New TField("Tipo"), OperadoresFiltros.Igual, New TValue(TipoDocumento.Facturas))
            Up.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(str_Factura))

            If Not Up.Execute() Then

                Throw New Exception(Up.MSG_Error)

            End If

            ' The same TUpdate is reused for the customer, so Clear must come first or the invoice
            ' values and filters would carry over.
            Up.Clear()

            'Actualizamos Cuentas 

            Up.Table = "cxc_Clientes"
            ' As in Insert, the note amount is added to the stored Saldo_Acreedor. This path also
            ' stamps the last-payment and last-movement dates with the current time.
            Up.SetValue("Saldo_Acreedor", New TExpOperation(New TField("Saldo_Acreedor"), OperacionExp.Suma, New TValue(_Cols.Monto)))
            Up.SetValue("Fecha_UltPago", New TValue(Now))
            Up.SetValue("Fecha_UltMovi", New TValue(Now))
            Up.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Up.Where(New TField("ID"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))
            If Not Up.Execute Then
                Throw New Exception(Up.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True

        Catch ex As Exception

            ' Failures here are logged under the "Insert" label.
            Save_Msg(Me, ex.Message, "Insert")
            _Transaccion.RollBack()
            _MsgError = ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Writes one audit row for the current note with an empty comment. It opens no transaction of
    ''' its own. A failure is only logged and returns False, and _MsgError is left unchanged.
    ''' </summary>
    Public Function Insert_Auditoria() As Boolean

        Try

            Dim ins As New TInsert(_Transaccion.Conexion)

            ins.Clear()
            ins.Table = "cxc_auditoria"

            ins.Into("Empresa", New TValue(_Cols.Empresa))
            ins.Into("TipoDocumento", New TValue(_Cols.Tipo))
            ins.Into("NumDocumento", New TValue(_Cols.Numero))
            ins.Into("Fecha", New TValue(_Cols.Fecha))
            ins.Into("Usuario", New TValue(_Cols.Usuario))
            ins.Into("Comentario", New TValue(""))


            If Not ins.Execute() Then

                Throw New Exception(ins.MSG_Error)

            End If


            Return True

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Insert_Auditoria")
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Adds one link row per row of the Detalle table, numbering the detail document as the note
    ''' number plus a dash and a counter, so note "42" gives "42-1", "42-2". The row contents are
    ''' not read, and every link carries the same Saldo and Monto from _Cols. The inserts run
    ''' without a transaction, so rows written before a failure stay.
    ''' </summary>
    Public Function Insert_Detalle_Docs() As Boolean
        Dim Rw As DataRow
        Dim Consec As Integer

        Try

            Consec = 1

            For Each Rw In _Data.Tables("Detalle").Rows

                ' A new TInsert is built for each row, so no values from the previous row carry
                ' over.
                Dim Inst_Det As New TInsert(_Transaccion.Conexion)

                Inst_Det.Clear()
                Inst_Det.Table = "cxc_DetalleDocumentos"

                Inst_Det.Into("id_Empresa", New TValue(_Cols.Empresa))
                Inst_Det.Into("TipoDocPadre", New TValue(_Cols.Tipo))
                Inst_Det.Into("NumDocPadre", New TValue(_Cols.Numero))
                Inst_Det.Into("TipoDocDetalle", New TValue(TipoDocumento.Facturas))
                Inst_Det.Into("NumDocDetalle", New TValue(_Cols.Numero & "-" & Consec))
                Inst_Det.Into("Saldo_DocDetalle", New TValue(_Cols.Saldo))
                Inst_Det.Into("Abono", New TValue(_Cols.Monto))
                Inst_Det.Into("Fecha", New TValue(Now))
                Inst_Det.Into("Moneda_DocDetalle", New TValue(1))

                If Not Inst_Det.Execute() Then
                    Throw New Exception(Inst_Det.MSG_Error)
                End If

                Consec += 1

            Next


            Return True

        Catch ex As Exception

            Save_Msg(Me, ex.Message, "Insert_Auditoria")
            Return False

        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of the first _Data table into _Cols. CType on a DBNull value throws, so
    ''' a null in any of these columns fails the load, and ListKey's catch reports it.
    ''' </summary>
    Protected Overrides Sub Record_Load()

        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)

            _Cols.Empresa = CType(.Item("Empresa"), Long)
            _Cols.Tipo = CType(.Item("Tipo"), Long)
            _Cols.Numero = CType(.Item("Numero"), String)
            _Cols.Cliente = CType(.Item("Cliente"), Long)
            _Cols.Fecha = CType(.Item("Fecha"), Date)
            _Cols.Vencimiento = CType(.Item("Vencimiento"), Date)
            _Cols.Usuario = CType(.Item("Usuario"), String)
            _Cols.Monto = CType(.Item("Monto"), Double)
            _Cols.Saldo = CType(.Item("Saldo"), Double)
            _Cols.Concepto = CType(.Item("Concepto"), String)
            _Cols.Estado = CType(.Item("Estado"), Long)
            _Cols.Moneda = CType(.Item("Moneda"), Long)
            _Cols.Sucursal = CType(.Item("Sucursal"), Integer)
            _Cols.CreacionLocal = CType(.Item("CreacionLocal"), Boolean)
            _Cols.CopiasPrint = CType(.Item("CopiasPrint"), Long)
            _Cols.State = CType(.Item("State"), Long)
            _Cols.FechaCierre = CType(.Item("FechaCierre"), Date)
            _Cols.tramite = CType(.Item("tramite"), Long)
            _Cols.Pendiente = CType(.Item("Pendiente"), Boolean)
            _Cols.ImpVentas = CType(.Item("ImpVentas"), Double)
            _Cols.Subtotal = CType(.Item("Subtotal"), Double)
            _Cols.Descuento = CType(.Item("Descuento"), Double)
            _Cols.tipodoc = CType(.Item("id_tipodoc"), Long)
            _Cols.FechaTransaccion = CType(.Item("FechaTransaccion"), Date)
            _Cols.TramiteCad = CType(.Item("TramiteCad"), Long)
            _Cols.TipoReversion = CType(.Item("TipoReversion"), Long)
            _Cols.FechaReversion = CType(.Item("FechaReversion"), Date)
            _Cols.Actualizacion = CType(.Item("Fecha_Actualizacion"), Date)

        End With

    End Sub


    ''' <summary>
    ''' The next Numero is MAX(Numero) + 1 within the same Empresa and Tipo, so a max of 41
    ''' gives 42. No rows (NULL) give 1; a failed query throws. Numero is a string, so it is cast to
    ''' numeric before MAX and non-numeric values are left out.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim Q As TQuery
        Q = New TQuery(_Transaccion.Conexion)
        ' MAX over the numeric cast of Numero makes "10" rank above "9", which a text MAX would
        ' not.
        Q.Selected(New TMax(New TCast(New TField("A", "Numero"), TypeField.Float), "Maximo"))
        Q.From(New TFrom("CxC_Notas", "A", True))
        Q.Where(New TField("A", "Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
        Q.Where(New TField("A", "Tipo"), OperadoresFiltros.Igual, New TValue(_Cols.Tipo))
        ' Numeric values only: a Numero such as "A-1" cannot be cast, so the ISNUMERIC filter
        ' keeps it out of the query.
        Q.Where(New TField("ISNUMERIC(A.Numero)"), OperadoresFiltros.Igual, New TValue(1))

        If Q.Open Then

            ' An aggregate without grouping returns exactly one row, so Rows(0) exists even when
            ' no note matches, and its NULL value means the first number.
            If IsDBNull(Q.Data.Rows(0).Item("Maximo")) Then

                Return 1

            Else

                Return CType(Q.Data.Rows(0).Item("Maximo") + 1, Long)

            End If

        End If

        ' Reached only when the query fails to open. This method throws rather than returning a
        ' flag like the others.
        Throw New Exception(Q.MSG_Error)

    End Function

    ''' <summary>
    ''' Looks up each row's Cuenta in Catalogo for the current Empresa and writes the found ID into
    ''' that row's CuentaConta column, which must already exist. It stops at the first account that
    ''' is not found or at the first failed query. An empty table returns True. There is no catch
    ''' here, so exceptions reach Insertar_Notas_CxC.
    ''' </summary>
    Private Function Obtener_ID_Cuentas() As Boolean
        Dim Query As New TQuery(_Transaccion_FAS.Conexion)
        Dim rw_detalle As DataRow

        For Each rw_detalle In _Data.Tables(0).Rows

            ' The same TQuery is reused for every row, so its fields and filters are added afresh
            ' after each Clear.
            Query.Selected(New TField("ID"))
            Query.From(New TFrom("Catalogo", True))
            Query.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Query.Where(New TField("Cuenta"), OperadoresFiltros.Igual, New TValue(rw_detalle("Cuenta")))

            If Query.Open Then

                If Query.RowCount > 0 Then

                    ' Only the first matching catalogue row is used when several share the same
                    ' Cuenta.
                    rw_detalle("CuentaConta") = Query.Data.Rows(0)("ID")

                    ' Clearing after each hit stops the next row's filters from being combined
                    ' with this row's.
                    Query.Clear()

                Else

                    _MsgError = "Cuenta no definida en el Catálogo. " & rw_detalle("Cuenta")
                    Return False

                End If

            Else

                _MsgError = Query.MSG_Error
                Return False

            End If

        Next

        Return True

    End Function

    ''' <summary>
    ''' Looks up the customer by Empresa and Numero, and uses the first row returned.
    ''' On success Cliente is replaced by that row's ID and Vencimiento moves forward by Plazo
    ''' days; a Plazo of 30 gives a date 30 days later. Running it twice would search by the ID
    ''' and add Plazo again. When no customer matches, it returns False with the reason in
    ''' _MsgError.
    ''' </summary>
    Private Function Obtener_Cliente_CXC() As Boolean

        Try

            Dim Q As New TQuery(_Transaccion_FAS.Conexion)

            Q.Selected(New TField("ID"))
            Q.Selected(New TField("Plazo"))
            Q.From(New TFrom("cxc_clientes", True))
            Q.Where(New TField("Empresa"), OperadoresFiltros.Igual, New TValue(_Cols.Empresa))
            Q.Where(New TField("Numero"), OperadoresFiltros.Igual, New TValue(_Cols.Cliente))


            If Q.Open Then

                If Q.RowCount > 0 Then

                    ' From here on _Cols.Cliente holds the customer ID that Insert uses for the
                    ' Saldo_Acreedor update.
                    _Cols.Cliente = Q.Data.Rows(0)("ID")
                    _Cols.Vencimiento = _Cols.Vencimiento.AddDays(Q.Data.Rows(0)("Plazo"))

                    Return True

                Else

                    ' The message shows the Numero that was searched for, because Cliente is only
                    ' replaced on a match.
                    _MsgError = "Cliente no definido. " & _Cols.Cliente
                    Return False

                End If

            Else

                _MsgError = Q.MSG_Error
                Return False

            End If

        Catch ex As Exception

            _MsgError = ex.Message
            Return False

        End Try

    End Function


End Class
