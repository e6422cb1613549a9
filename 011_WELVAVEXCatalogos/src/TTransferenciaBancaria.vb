' Reads and writes rows of the PV_Transferencia_Bancaria_Control table through the
' WELVAVEX.AccesoTablas query builders, always on the connection held by the inherited
' _Transaccion. The working record lives in _Cols. Insert writes all of its columns, Modify and
' Remove locate their row by its Emp_Id and Consecutivo, and ListKey and ListKey_Consecutivo
' refill it from the first matching row through Record_Load. List puts a display grid into the
' inherited _Data set, while Lista and ObtenerComprobante return new record objects and leave
' _Cols alone. Every public data method catches its own exceptions, logs them with Save_Msg,
' stores the text in _MsgError and signals failure through its return value (False, Nothing or the
' message string).
Imports System.Linq
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.BITACORASQL


''' <summary>
''' Table manager built on TManagerTable. It relies on the inherited _Transaccion, _Data, _Eof and
''' _MsgError members and on Clear, none of which are declared here, and it overrides the base
''' class's write, load and numbering hooks for this table.
''' </summary>
Public Class TTransferenciaBancaria
    Inherits WELVAVEX.AccesoTablas.TManagerTable
    ''' <summary>
    ''' The single working record shared by every method here. Col hands out this same instance, so
    ''' a caller that sets Col.Emp_Id and Col.Consecutivo before Modify, Remove or
    ''' ListKey_Consecutivo is choosing the target row.
    ''' </summary>
    Private _Cols As New TRegTransferenciaBancaria
    ''' <summary>
    ''' The connection is handed to the base class. All queries below run on _Transaccion.Conexion
    ''' rather than on pConexion directly.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.new(pConexion)
    End Sub
    ''' <summary>
    ''' Assigning Col replaces the whole working record. Later loads and Initialize calls then act
    ''' on whichever instance is current at that time.
    ''' </summary>
    Public Property Col As TRegTransferenciaBancaria
        Get
            Return _Cols
        End Get
        Set(value As TRegTransferenciaBancaria)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Writes every column of _Cols as one new row. No transaction is opened here, unlike Remove,
    ''' so any grouping with other writes is up to the caller. The aplicación, facturación and
    ''' rechazo dates are not written; Modify stamps them when the state changes.
    ''' </summary>
    Public Overrides Function Insert() As Boolean

        Try

            Dim Inst As New TInsert(_Transaccion.Conexion)
            Inst.Table = "PV_Transferencia_Bancaria_Control"
            Inst.Into("Emp_Id", New TValue(_Cols.Emp_Id))
            ' Id is converted with ToString before binding, so the statement receives its text
            ' form rather than the typed value.
            Inst.Into("Id", New TValue(_Cols.Id.ToString))
            Inst.Into("Consecutivo", New TValue(_Cols.Consecutivo))
            Inst.Into("Suc_Id", New TValue(_Cols.Suc_Id))
            Inst.Into("Venta_Id", New TValue(_Cols.Venta_Id))
            Inst.Into("CC_Id", New TValue(_Cols.CC_Id))
            Inst.Into("Orden_Id", New TValue(_Cols.Orden_Id))
            Inst.Into("Socio_Nombre", New TValue(_Cols.Socio_Nombre))
            Inst.Into("Socio_Correo", New TValue(_Cols.Socio_Correo))
            Inst.Into("Socio_Telefono", New TValue(_Cols.Socio_Telefono))
            Inst.Into("Banco_Id", New TValue(_Cols.Banco_Id))
            Inst.Into("Cuenta_Id", New TValue(_Cols.Cuenta_Id))
            Inst.Into("Cuenta_Numero", New TValue(_Cols.Cuenta_Numero))
            Inst.Into("Transferencia_Numero", New TValue(_Cols.Transferencia_Numero))
            Inst.Into("Moneda_Id", New TValue(_Cols.Moneda_Id))
            Inst.Into("Transferencia_Total", New TValue(_Cols.Transferencia_Total))
            Inst.Into("Transferencia_Total_Moneda", New TValue(_Cols.Transferencia_Total_Moneda))
            Inst.Into("Transferencia_Total_Tipo_Cambio", New TValue(_Cols.Transferencia_Total_Tipo_Cambio))
            ' The receipt column is listed only when a receipt exists, and it is bound to the
            ' @Imagen parameter whose bytes ExecuteImagen receives below. Without a receipt the
            ' column is left out of the INSERT, so the table's default applies.
            If _Cols.Comprobante IsNot Nothing Then Inst.Into("Transferencia_Comprobante", New TField("@Imagen"))
            Inst.Into("Transferencia_Fecha", New TValue(_Cols.Transferencia_Fecha))
            Inst.Into("Transferencia_Estado", New TValue(_Cols.Transferencia_Estado))
            Inst.Into("Usuario_Id_Aplica", New TValue(_Cols.Usuario_Id_Aplica))
            Inst.Into("Usuario_Id_Factura", New TValue(_Cols.Usuario_Id_Factura))
            Inst.Into("Usuario_Id_Rechaza", New TValue(_Cols.Usuario_Id_Rechaza))
            Inst.Into("TipoDoc_Id_Ref", New TValue(_Cols.TipoDoc_Id_Ref))
            Inst.Into("Suc_Id_Ref", New TValue(_Cols.Suc_Id_Ref))
            Inst.Into("Caja_Id_Ref", New TValue(_Cols.Caja_Id_Ref))
            Inst.Into("Factura_Id_Ref", New TValue(_Cols.Factura_Id_Ref))
            Inst.Into("Cierre_Id", New TValue(_Cols.Cierre_Id))

            ' ExecuteImagen runs the insert with _Cols.Comprobante as the image parameter. A
            ' reported failure is logged under "Insert", while thrown exceptions go to the Catch
            ' and are logged with the exception's Source.
            If Not Inst.ExecuteImagen(_Cols.Comprobante) Then
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Inst.MSG_Error, "Insert")
                _MsgError = Inst.MSG_Error
                Return False
            End If

            Return True
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates only the state of an existing transfer, together with the user and timestamp that
    ''' belong to that state; the other columns of _Cols are ignored. The row is found by Emp_Id and
    ''' Consecutivo, so both must be set in _Cols before the call.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            Dim Inst As New TUpdate(_Transaccion.Conexion)
            Inst.Table = "PV_Transferencia_Bancaria_Control"

            ' Each state code carries its own pair of columns: AP sets Usuario_Id_Aplica and
            ' Transferencia_Fecha_Aplicacion, RE the rechazo pair and FA the facturación pair. Any
            ' other code, such as PE, changes only Transferencia_Estado.
            If Not String.IsNullOrEmpty(_Cols.Transferencia_Estado) Then
                Inst.SetValue("Transferencia_Estado", New TValue(_Cols.Transferencia_Estado))
                Select Case _Cols.Transferencia_Estado
                    Case "AP"

                        ' A user id of 0 or less leaves the stored user as it was, but the
                        ' timestamp below is stamped anyway.
                        If _Cols.Usuario_Id_Aplica > 0 Then
                            Inst.SetValue("Usuario_Id_Aplica", New TValue(_Cols.Usuario_Id_Aplica))
                        End If

                        ' Now reads the local clock of the machine running this code, not the
                        ' database server's clock, so the stored time follows that host's time
                        ' zone.
                        Inst.SetValue("Transferencia_Fecha_Aplicacion", New TValue(Now))
                    Case "RE"
                        If _Cols.Usuario_Id_Rechaza > 0 Then
                            Inst.SetValue("Usuario_Id_Rechaza", New TValue(_Cols.Usuario_Id_Rechaza))
                        End If
                        Inst.SetValue("Transferencia_Fecha_Rechazo", New TValue(Now))
                    Case "FA"
                        If _Cols.Usuario_Id_Factura > 0 Then
                            Inst.SetValue("Usuario_Id_Factura", New TValue(_Cols.Usuario_Id_Factura))
                        End If
                        Inst.SetValue("Transferencia_Fecha_Facturacion", New TValue(Now))
                End Select
            End If

            ' The update is scoped to one company by Emp_Id as well as by Consecutivo.
            Inst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Inst.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))
            ' A failed update is raised as an exception, so it is logged under "Modify" by the
            ' same Catch as every other error.
            If Not Inst.Execute Then
                Throw New Exception(Inst.MSG_Error)
            End If

            ' After a rejection the full row is reloaded into _Cols, so the caller sees the stored
            ' rechazo date and user. That lookup filters by Consecutivo alone, and its outcome
            ' does not change the True returned here.
            If _Cols.Transferencia_Estado = "RE" Then
                ListKey_Consecutivo()
            End If

            Return True
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, "Modify")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the row keyed by Emp_Id and Consecutivo inside its own transaction. Commit is
    ''' reached only after Execute succeeds, and any exception raised inside the Try, including one
    ''' from BeginTransaction, reaches RollBack in the Catch.
    ''' </summary>
    Public Overrides Function Remove() As Boolean
        Try

            _Transaccion.BeginTransaction()

            Dim Inst As New TDelete(_Transaccion.Conexion)
            Inst.Table = "PV_Transferencia_Bancaria_Control"
            Inst.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            Inst.Where(New TField("Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))

            ' Turning the failed delete into an exception sends it through the one Catch that both
            ' logs the error and rolls the transaction back.
            If Not Inst.Execute Then
                Throw New Exception(Inst.MSG_Error)
            End If

            _Transaccion.Commit()

            Return True

        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            _Transaccion.RollBack()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads one transfer into _Cols by the full key: Emp_Id, Id and Consecutivo must all match.
    ''' The result replaces the contents of _Data, and Record_Load copies its first row into _Cols.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "id"))
            SQL.Selected(New TField("A", "Consecutivo"))
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "Venta_Id"))
            SQL.Selected(New TField("A", "CC_Id"))
            SQL.Selected(New TField("A", "Orden_Id"))
            SQL.Selected(New TField("A", "Socio_Nombre"))
            SQL.Selected(New TField("A", "Socio_Correo"))
            SQL.Selected(New TField("A", "Socio_Telefono"))
            SQL.Selected(New TField("A", "Banco_Id"))
            SQL.Selected(New TField("A", "Cuenta_Id"))
            SQL.Selected(New TField("A", "Cuenta_Numero"))
            SQL.Selected(New TField("A", "Transferencia_Numero"))
            SQL.Selected(New TField("A", "Moneda_Id"))
            SQL.Selected(New TField("A", "Transferencia_Total"))
            SQL.Selected(New TField("A", "Transferencia_Total_Moneda"))
            SQL.Selected(New TField("A", "Transferencia_Total_Tipo_Cambio"))
            SQL.Selected(New TField("A", "Transferencia_Comprobante"))
            SQL.Selected(New TField("A", "Transferencia_Fecha"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Aplicacion"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Facturacion"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Rechazo"))
            SQL.Selected(New TField("A", "Transferencia_Estado"))

            SQL.Selected(New TField("A", "Usuario_Id_Aplica"))
            SQL.Selected(New TField("A", "Usuario_Id_Factura"))
            SQL.Selected(New TField("A", "Usuario_Id_Rechaza"))
            SQL.Selected(New TField("A", "TipoDoc_Id_Ref"))
            SQL.Selected(New TField("A", "Suc_Id_Ref"))
            SQL.Selected(New TField("A", "Caja_Id_Ref"))
            SQL.Selected(New TField("A", "Factura_Id_Ref"))
            SQL.Selected(New TField("A", "Cierre_Id"))
            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            SQL.Where(New TField("A", "Id"), OperadoresFiltros.Igual, New TValue(_Cols.Id))
            SQL.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))
            ' There are three outcomes. When rows are found, _Eof becomes False and _Cols is
            ' filled. When there are none, _Eof becomes True, _MsgError becomes "No hay datos" and
            ' Initialize resets _Cols, which also clears the key values the caller set. When the
            ' query fails, _Cols and _Data are left as they were.
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    ' Clear is called before the new table is added, because Record_Load reads
                    ' _Data.Tables(0) and that index must hold this query's result.
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "ListKey")
                _MsgError = SQL.MSG_Error
                Return False
            End If

        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds a display grid of one company's transfers and stores it in _Data instead of returning
    ''' records; the aliases Fecha, Cliente, ECO/EXP, Banco, Cuenta, Comprobante, Estado and Monto
    ''' name its columns. Both joins are inner, so a transfer without a matching bank account row,
    ''' or whose account has no matching bank, is not listed.
    ''' </summary>
    Public Overrides Function List(Param As ParamFilter) As Boolean
        Try
            ' The bank account is matched on company, bank and account. The bank itself is matched
            ' on company and bank through the account row.
            Dim FromBco As New TJoin(TTipoJoin.Inner, "Banco_Cuenta_Deposito", "B")
            FromBco.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            FromBco.Where(New TField("A", "Banco_id"), OperadoresFiltros.Igual, New TField("B", "Banco_id"))
            FromBco.Where(New TField("A", "Cuenta_Id"), OperadoresFiltros.Igual, New TField("B", "Cuenta_Id"))

            Dim FromB As New TJoin(TTipoJoin.Inner, "Banco", "C")
            FromB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            FromB.Where(New TField("B", "Banco_id"), OperadoresFiltros.Igual, New TField("C", "Banco_id"))

            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Transferencia_Fecha", "Fecha"))
            SQL.Selected(New TField("B", "Cuenta_Nombre", "Cliente"))
            ' Joins the order id and the call-center id as text. For example, Orden_Id 15 and
            ' CC_Id 3 give "15 / 3".
            SQL.Selected(New TField("", "CONVERT(varchar,A.Orden_Id) +' / '+ CONVERT(varchar,A.CC_Id)", "ECO/EXP"))
            SQL.Selected(New TField("C", "Banco_Nombre", "Banco"))
            SQL.Selected(New TField("B", "Cuenta_Numero", "Cuenta"))
            SQL.Selected(New TField("A", "Transferencia_Comprobante", "Comprobante"))
            ' Turns state codes into labels: PE, FA, RE and AP become PENDIENTE, FACTURADO,
            ' RECHAZADO and APLICADO, and any other code is also shown as FACTURADO.
            SQL.Selected(New TField("", "Case when A.Transferencia_Estado='PE' then 'PENDIENTE' when A.Transferencia_Estado='FA' then 'FACTURADO'  when A.Transferencia_Estado='RE' then 'RECHAZADO' when A.Transferencia_Estado='AP' then 'APLICADO' ELSE 'FACTURADO' END ", "Estado"))
            SQL.Selected(New TField("A", "Transferencia_Total", "Monto"))
            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            SQL.From(FromBco)
            SQL.From(FromB)
            ' Param.Empresa always limits the grid to one company; the state and bank filters
            ' below are optional.
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))

            If Param.Estado <> "Todos" Then
                SQL.Where(New TField("A", "Transferencia_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If

            ' A bank id of 0 means every bank.
            If Param.Banco <> 0 Then
                SQL.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Banco))
            End If
            ' Both date bounds are inclusive. As in Lista, one day is added to the end so the
            ' whole last day is included.
            SQL.Where(New TField("A", "Transferencia_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            SQL.Where(New TField("A", "Transferencia_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta.AddDays(1)))
            If SQL.Open Then
                ' A successful query with zero rows still returns True; _Eof is what tells the
                ' caller the grid is empty. _Cols is reset because grid rows are never copied into
                ' it.
                _Eof = SQL.RowCount <= 0
                Clear()
                _Data.Tables.Add(SQL.Data)
                _MsgError = ""
                _Cols.Initialize()
                Return True
            Else
                WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, SQL.MSG_Error, "List")
                _MsgError = SQL.MSG_Error
                Return False
            End If
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Applies the same joins and filters as List, but returns one TRegTransferenciaBancaria per
    ''' row and leaves _Data and _Cols untouched. It returns an empty list when nothing matches and
    ''' Nothing on any failure, with the text in _MsgError.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegTransferenciaBancaria)
        Try
            Dim SQLResult As New List(Of TRegTransferenciaBancaria)

            Dim FromBco As New TJoin(TTipoJoin.Inner, "Banco_Cuenta_Deposito", "B")
            FromBco.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            FromBco.Where(New TField("A", "Banco_id"), OperadoresFiltros.Igual, New TField("B", "Banco_id"))
            FromBco.Where(New TField("A", "Cuenta_Id"), OperadoresFiltros.Igual, New TField("B", "Cuenta_Id"))

            Dim FromB As New TJoin(TTipoJoin.Inner, "Banco", "C")
            FromB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            FromB.Where(New TField("B", "Banco_id"), OperadoresFiltros.Igual, New TField("C", "Banco_id"))

            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Id", "Id"))
            SQL.Selected(New TField("A", "Consecutivo", "Consecutivo"))
            SQL.Selected(New TField("A", "Socio_Nombre", "Socio"))
            SQL.Selected(New TField("A", "Transferencia_Fecha", "Fecha"))
            SQL.Selected(New TField("B", "Cuenta_Nombre", "Cliente"))
            ' Here ECO pairs Venta_Id with Orden_Id, unlike the Orden_Id / CC_Id pair in List. For
            ' example, 120 and 45 give "120 / 45".
            SQL.Selected(New TField("", "CONVERT(varchar,A.Venta_Id)+' / '+CONVERT(varchar,A.Orden_Id)", "ECO"))
            SQL.Selected(New TField("C", "Banco_Nombre", "Banco"))
            SQL.Selected(New TField("B", "Cuenta_Numero", "Cuenta"))
            SQL.Selected(New TField("A", "Transferencia_Numero", "Numero"))
            SQL.Selected(New TField("A", "Transferencia_Comprobante", "Comprobante"))
            ' This CASE has no FA branch, but FA still falls through ELSE to FACTURADO, so the
            ' labels come out the same as in List.
            SQL.Selected(New TField("", "Case when A.Transferencia_Estado='PE' then 'PENDIENTE' when A.Transferencia_Estado='RE' then 'RECHAZADO' when A.Transferencia_Estado='AP' then 'APLICADO' ELSE 'FACTURADO' END ", "Estado"))
            SQL.Selected(New TField("A", "Transferencia_Total", "Monto"))
            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            SQL.From(FromBco)
            SQL.From(FromB)
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Here "TD" is the value that turns the state filter off.
            If Param.Estado <> "TD" Then
                SQL.Where(New TField("A", "Transferencia_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If
            If Param.Banco <> 0 Then
                SQL.Where(New TField("A", "Banco_Id"), OperadoresFiltros.Igual, New TValue(Param.Banco))
            End If
            SQL.Where(New TField("A", "Transferencia_Fecha"), OperadoresFiltros.MayorOIgual, New TValue(Param.FechaDesde))
            SQL.Where(New TField("A", "Transferencia_Fecha"), OperadoresFiltros.MenorOIgual, New TValue(Param.FechaHasta.AddDays(1)))

            If SQL.Open Then

                ' Rows are cast to Object, so A("Id") and the other lookups are late-bound DataRow
                ' accesses, converted to each property's type at run time. A cell that cannot be
                ' converted throws into the Catch. Transferencia_Estado receives the label text,
                ' such as PENDIENTE, not the two-letter code.
                SQLResult = SQL.Data.Rows.Cast(Of Object)().[Select](Function(A) New TRegTransferenciaBancaria With {
                                                                    .Id = CType(If(A("Id"), Guid.Empty), Guid),
                                                                    .Consecutivo = A("Consecutivo"),
                                                                    .Transferencia_Fecha = A("Fecha"),
                                                                    .Cuenta_Nombre = A("Socio"),
                                                                    .Transferencia_Estado = A("Estado"),
                                                                    .Transferencia_Numero = A("Numero"),
                                                                    .EcoExp = A("ECO"),
                                                                    .Banco = A("Banco"),
                                                                    .Cuenta_Numero = A("Cuenta"),
                                                                    .Comprobante = A("Comprobante"),
                                                                    .Transferencia_Total = A("Monto")
                                                                }).ToList()
            Else
                ' A failed query is raised so the Catch logs it and returns Nothing.
                Throw New Exception(SQL.MSG_Error)
            End If

            Return SQLResult
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Fetches the receipt and audit details of one transfer and returns them as a new record,
    ''' leaving _Cols untouched. The row is found by company and by Consecutivo, the latter taken
    ''' from Param.Id. The names of the users who applied, invoiced or rejected the transfer come
    ''' from three separate joins to Seg_Usuario.
    ''' </summary>
    Public Function ObtenerComprobante(Param As ParamFilter) As TRegTransferenciaBancaria
        Try
            Dim SQLResult As New List(Of TRegTransferenciaBancaria)

            Dim FromBco As New TJoin(TTipoJoin.Inner, "Banco_Cuenta_Deposito", "B")
            FromBco.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("B", "Emp_Id"))
            FromBco.Where(New TField("A", "Banco_id"), OperadoresFiltros.Igual, New TField("B", "Banco_id"))
            FromBco.Where(New TField("A", "Cuenta_Id"), OperadoresFiltros.Igual, New TField("B", "Cuenta_Id"))

            Dim FromB As New TJoin(TTipoJoin.Inner, "Banco", "C")
            FromB.Where(New TField("B", "Emp_Id"), OperadoresFiltros.Igual, New TField("C", "Emp_Id"))
            FromB.Where(New TField("B", "Banco_id"), OperadoresFiltros.Igual, New TField("C", "Banco_id"))

            ' These user joins are left joins, unlike the inner bank joins, so a transfer whose
            ' user id matches no Seg_Usuario row is still returned, with a null name.
            Dim FromU As New TJoin(TTipoJoin.Left, "Seg_Usuario", "D")
            FromU.Where(New TField("A", "Usuario_Id_Aplica"), OperadoresFiltros.Igual, New TField("D", "Usuario_Id"))

            Dim FromUF As New TJoin(TTipoJoin.Left, "Seg_Usuario", "E")
            FromUF.Where(New TField("A", "Usuario_Id_Factura"), OperadoresFiltros.Igual, New TField("E", "Usuario_Id"))

            Dim FromUR As New TJoin(TTipoJoin.Left, "Seg_Usuario", "F")
            FromUR.Where(New TField("A", "Usuario_Id_Rechaza"), OperadoresFiltros.Igual, New TField("F", "Usuario_Id"))

            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("C", "Banco_Nombre", "Banco"))
            SQL.Selected(New TField("", "Case when A.Transferencia_Estado='PE' then 'PENDIENTE' when A.Transferencia_Estado='FA' then 'FACTURADO'  when A.Transferencia_Estado='RE' then 'RECHAZADO' when A.Transferencia_Estado='AP' then 'APLICADO' ELSE 'FACTURADO' END", "Estado"))
            SQL.Selected(New TField("B", "Cuenta_Numero", "Cuenta"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Aplicacion", "FechaAP"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Rechazo", "FechaRCH"))
            SQL.Selected(New TField("A", "Transferencia_Numero", "Numero"))
            ' A user id of 0 is shown as an empty name instead of whatever the left join produced
            ' for it.
            SQL.Selected(New TField("", " case when A.Usuario_Id_Aplica=0 then '' else D.Usuario_Nombre end", "UsuarioAP"))
            SQL.Selected(New TField("", " case when A.Usuario_Id_Rechaza=0 then '' else F.Usuario_Nombre end", "UsuarioRCH"))
            SQL.Selected(New TField("A", "Transferencia_Total", "Monto"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Facturacion", "FechaFAC"))
            SQL.Selected(New TField("", " case when A.Usuario_Id_Factura=0 then '' else E.Usuario_Nombre end", "UsuarioFactura"))
            SQL.Selected(New TField("A", "Transferencia_Comprobante", "Comprobante"))

            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            SQL.From(FromBco)
            SQL.From(FromB)
            SQL.From(FromU)
            SQL.From(FromUF)
            SQL.From(FromUR)
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            ' Param.Id is compared with Consecutivo, not with the Id column.
            SQL.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If SQL.Open Then

                SQLResult = SQL.Data.Rows.Cast(Of Object)().[Select](Function(A) New TRegTransferenciaBancaria With {
                                                                    .Banco = A("Banco"),
                                                                    .Transferencia_Estado = A("Estado"),
                                                                    .Cuenta_Numero = A("Cuenta"),
                                                                    .Transferencia_Fecha_Aplicacion = A("FechaAP"),
                                                                    .Transferencia_Fecha_Rechazo = A("FechaRCH"),
                                                                    .Transferencia_Numero = A("Numero"),
                                                                    .Usuario_Rechazo_Nombre = A("UsuarioRCH"),
                                                                    .Usuario_Aplica_Nombre = A("UsuarioAP"),
                                                                    .Transferencia_Total = A("Monto"),
                                                                    .Transferencia_Fecha_Facturacion = A("FechaFAC"),
                                                                    .Usuario_Factura_Nombre = A("UsuarioFactura"),
                                                                    .Comprobante = A("Comprobante")
                                                                }).ToList()
            Else
                Throw New Exception(SQL.MSG_Error)
            End If

            ' Only the first row is returned. When nothing matches, indexing the empty list
            ' throws, and the Catch turns that into Nothing with the error text in _MsgError.
            Return SQLResult(0)
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, Err.Source)
            _MsgError = Err.Message
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Checks the transfers of one call-center order, matching CC_Id against Param.CallCenter_Id
    ''' and Orden_Id against Param.Id, and returns a Spanish message for the first row in state PE,
    ''' RE or FA. An empty string means there were no rows, or only rows in other states such as AP.
    ''' </summary>
    Public Function Lista_Por_Orden_Express(Param As ParamFilter) As String
        Try
            Dim Result As String = ""
            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "Transferencia_Estado"))
            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Param.Empresa))
            SQL.Where(New TField("A", "CC_Id"), OperadoresFiltros.Igual, New TValue(Param.CallCenter_Id))
            SQL.Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(Param.Id))

            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    For Each Row As DataRow In SQL.Data.Rows
                        ' Rows are scanned in the order the query returns them. The first PE, RE
                        ' or FA row decides the message, and later rows are not examined.
                        If Row("Transferencia_Estado") = "PE" Then
                            Result = "La transferencia bancaria asociada a la orden esta pendiente de aplicar."
                            Exit For
                        ElseIf Row("Transferencia_Estado") = "RE" Then
                            Result = "La transferencia bancaria asociada a la orden esta rechazada."
                            Exit For
                        ElseIf Row("Transferencia_Estado") = "FA" Then
                            Result = "La transferencia bancaria asociada a la orden esta facturada."
                            Exit For
                        End If
                    Next
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
            Return Result

        Catch ee As Exception

            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ee.Message, "Lista_Por_Orden_Express")
            _MsgError = ee.Message
            ' On error the exception text is returned, so callers get a non-empty string both for
            ' a transfer in one of those states and for a failure.
            Return ee.Message
        End Try
    End Function

    ''' <summary>
    ''' Performs the same load as ListKey, but keyed by Consecutivo alone. Modify calls it to
    ''' refresh _Cols after a rejection. It sets _Eof, _Data and _Cols the same way ListKey does,
    ''' except that a query failure is thrown and logged under this method's name.
    ''' </summary>
    Public Function ListKey_Consecutivo() As Boolean
        Try

            Dim SQL As New TQuery(_Transaccion.Conexion)
            SQL.Selected(New TField("A", "id"))
            SQL.Selected(New TField("A", "Consecutivo"))
            SQL.Selected(New TField("A", "Emp_Id"))
            SQL.Selected(New TField("A", "Suc_Id"))
            SQL.Selected(New TField("A", "Venta_Id"))
            SQL.Selected(New TField("A", "CC_Id"))
            SQL.Selected(New TField("A", "Orden_Id"))
            SQL.Selected(New TField("A", "Socio_Nombre"))
            SQL.Selected(New TField("A", "Socio_Correo"))
            SQL.Selected(New TField("A", "Socio_Telefono"))
            SQL.Selected(New TField("A", "Banco_Id"))
            SQL.Selected(New TField("A", "Cuenta_Id"))
            SQL.Selected(New TField("A", "Cuenta_Numero"))
            SQL.Selected(New TField("A", "Transferencia_Numero"))
            SQL.Selected(New TField("A", "Moneda_Id"))
            SQL.Selected(New TField("A", "Transferencia_Total"))
            SQL.Selected(New TField("A", "Transferencia_Total_Moneda"))
            SQL.Selected(New TField("A", "Transferencia_Total_Tipo_Cambio"))
            SQL.Selected(New TField("A", "Transferencia_Comprobante"))
            SQL.Selected(New TField("A", "Transferencia_Fecha"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Aplicacion"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Facturacion"))
            SQL.Selected(New TField("A", "Transferencia_Fecha_Rechazo"))
            SQL.Selected(New TField("A", "Transferencia_Estado"))
            SQL.Selected(New TField("A", "Usuario_Id_Aplica"))
            SQL.Selected(New TField("A", "Usuario_Id_Factura"))
            SQL.Selected(New TField("A", "Usuario_Id_Rechaza"))
            SQL.Selected(New TField("A", "TipoDoc_Id_Ref"))
            SQL.Selected(New TField("A", "Suc_Id_Ref"))
            SQL.Selected(New TField("A", "Caja_Id_Ref"))
            SQL.Selected(New TField("A", "Factura_Id_Ref"))
            SQL.Selected(New TField("A", "Cierre_Id"))
            SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
            ' Only Consecutivo filters this load. When more than one row matches, Record_Load
            ' takes the first one returned.
            SQL.Where(New TField("A", "Consecutivo"), OperadoresFiltros.Igual, New TValue(_Cols.Consecutivo))
            If SQL.Open Then
                If SQL.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    _Data.Tables.Add(SQL.Data)
                    Record_Load()
                    Return True
                Else
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                Throw New Exception(SQL.MSG_Error)
            End If
        Catch Err As Exception
            WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, Err.Message, "ListKey_Consecutivo")
            _MsgError = Err.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Copies the first row of _Data.Tables(0) into _Cols, so it may run only after a load has put
    ''' a non-empty table there. Initialize runs first, so fields not read below, such as Banco or
    ''' EcoExp, are reset instead of keeping values from an earlier record. Each assignment converts
    ''' its cell to the property type at run time.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Dim Row As DataRow
        _Cols.Initialize()
        Row = _Data.Tables(0).Rows(0)
        ' The id cell falls back to Guid.Empty when it is Nothing, before it is converted to Guid.
        _Cols.Id = CType(If(Row("id"), Guid.Empty), Guid)
        _Cols.Consecutivo = Row("Consecutivo")
        _Cols.Emp_Id = Row("Emp_Id")
        _Cols.Suc_Id = Row("Suc_Id")
        _Cols.Venta_Id = Row("Venta_Id")
        _Cols.CC_Id = Row("CC_Id")
        _Cols.Orden_Id = Row("Orden_Id")
        _Cols.Socio_Nombre = Row("Socio_Nombre")
        _Cols.Socio_Correo = Row("Socio_Correo")
        _Cols.Socio_Telefono = Row("Socio_Telefono")
        _Cols.Banco_Id = Row("Banco_Id")
        _Cols.Cuenta_Id = Row("Cuenta_Id")
        _Cols.Cuenta_Numero = Row("Cuenta_Numero")
        _Cols.Transferencia_Numero = Row("Transferencia_Numero")
        _Cols.Moneda_Id = Row("Moneda_Id")
        _Cols.Transferencia_Total = Row("Transferencia_Total")
        _Cols.Transferencia_Total_Moneda = Row("Transferencia_Total_Moneda")
        _Cols.Transferencia_Total_Tipo_Cambio = Row("Transferencia_Total_Tipo_Cambio")
        _Cols.Comprobante = Row("Transferencia_Comprobante")
        _Cols.Transferencia_Fecha = Row("Transferencia_Fecha")
        _Cols.Transferencia_Fecha_Aplicacion = Row("Transferencia_Fecha_Aplicacion")
        _Cols.Transferencia_Fecha_Facturacion = Row("Transferencia_Fecha_Facturacion")
        _Cols.Transferencia_Fecha_Rechazo = Row("Transferencia_Fecha_Rechazo")
        _Cols.Transferencia_Estado = Row("Transferencia_Estado")
        _Cols.Usuario_Id_Aplica = Row("Usuario_Id_Aplica")
        _Cols.Usuario_Id_Factura = Row("Usuario_Id_Factura")
        _Cols.Usuario_Id_Rechaza = Row("Usuario_Id_Rechaza")
        _Cols.TipoDoc_Id_Ref = Row("TipoDoc_Id_Ref")
        _Cols.Suc_Id_Ref = Row("Suc_Id_Ref")
        _Cols.Caja_Id_Ref = Row("Caja_Id_Ref")
        _Cols.Factura_Id_Ref = Row("Factura_Id_Ref")
        _Cols.Cierre_Id = Row("Cierre_Id")
        Row = Nothing
    End Sub

    ''' <summary>
    ''' Computes the next Id per company as the highest existing value plus one. It returns 1 when
    ''' the company has no rows, because MAX then yields NULL; a failed query raises its error.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long

        Dim SQL As New TQuery(_Transaccion.Conexion)
        SQL.Selected(New TMax(New TField("A", "Id"), "Maximo"))
        SQL.From(New TFrom("PV_Transferencia_Bancaria_Control", "A"))
        SQL.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
        If SQL.Open Then
            ' Rows(0) always exists, because MAX without GROUP BY returns exactly one row even
            ' when no rows match; only its value can be NULL.
            If IsDBNull(SQL.Data.Rows(0).Item("Maximo")) Then
                Return 1
            Else
                ' For example, a highest Id of 41 yields 42.
                Return SQL.Data.Rows(0).Item("Maximo") + 1
            End If
        Else
            Throw New Exception(SQL.MSG_Error)
        End If

    End Function

End Class
