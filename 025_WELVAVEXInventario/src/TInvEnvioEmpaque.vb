' Stores and reads packaging shipments held as one header row in Inv_Envio_Empaque_Encabezado plus
' numbered detail rows in Inv_Envio_Empaque_Detalle, each keyed by Emp_Id, Suc_Id,
' CEDI_Destino_Id, Bodega_Destino_Id and Envio_Id. Every method takes its keys and values from the
' shared _Cols record, and the list methods put their result table into _Data. The header moves
' through the states GU, AP and RE: Insert and Modify write whatever Estado _Cols holds,
' Aplicar_Envio_CEDI sets AP and queues the packages through TEmpaque, and Aplicar_Recepcion_CEDI
' sets RE and marks each package received or not. Writing methods open a transaction and call
' private helpers that only store _MsgError and return False; the caller turns that False into an
' exception so the whole transaction rolls back.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.Parametros
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.Catalogos
Imports WELVAVEX.MENSAJES

Public Class TInvEnvioEmpaque
    Inherits TManagerTable
    ''' <summary>
    ''' Single working record shared by all methods: it supplies the keys for queries and writes,
    ''' the detail table DtDetalle and the previous destination values (CEDI_Destino_Anterior,
    ''' Bodega_Destino_Anterior) that locate the existing rows.
    ''' </summary>
    Private _Cols As TRegInvEnvioEmpaque

    ''' <summary>
    ''' The connection goes to the base class; _Cols starts as a fresh record, so callers fill Col
    ''' before calling any query or write.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)

        _Cols = New TRegInvEnvioEmpaque()
    End Sub

    ''' <summary>
    ''' Replacing the record swaps the source of every key and value that the following calls use;
    ''' the setter does no validation.
    ''' </summary>
    Public Property Col As TRegInvEnvioEmpaque
        Get
            Return _Cols
        End Get
        Set(value As TRegInvEnvioEmpaque)
            _Cols = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new shipment: the header first, because Insertar_Encabezado assigns _Cols.Envio_Id
    ''' and Insertar_Detalle then stamps that id on every detail row.
    ''' </summary>
    Public Overrides Function Insert() As Boolean
        Try
          
            _Transaccion.BeginTransaction()

            ' The helpers catch their own errors and return False with _MsgError set; rethrowing
            ' here sends control to the Catch block, which rolls back the header if the detail
            ' fails.
            If Not Insertar_Encabezado() Then Throw New Exception(_MsgError)
            If Not Insertar_Detalle() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            ' Rollback comes before logging, so a failure leaves neither a header nor a partial
            ' detail written through this transaction; the return value is False and _MsgError
            ' holds the reason.
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Edits an existing shipment. Actualizar_Encabezado(False, False, True) deletes the detail
    ''' rows found under the previous destination and updates the header without touching the
    ''' apply/receive user and date; Actualizar_Detalle then deletes again under the same keys and
    ''' reinserts DtDetalle under the current destination.
    ''' </summary>
    Public Overrides Function Modify() As Boolean
        Try
            _Transaccion.BeginTransaction()

            If Not Actualizar_Encabezado(False, False, True) Then Throw New Exception(_MsgError)
            If Not Actualizar_Detalle() Then Throw New Exception(_MsgError)

            _Transaccion.Commit()

            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Loads the packages of one shipment (keys Emp_Id, Suc_Id, Envio_Id from _Cols) while it is
    ''' still in state GU or AP, one row per detail line with its package description and type.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try

            ' Translates Inv_Empaque.Empaque_Tipo into a label: '1' Bandeja, '2' Corrugado, '3'
            ' Hielera; any other value, including null from an unmatched join, yields the empty
            ' default.
            Dim cas As New TCase(New TField("IE", "Empaque_Tipo"), New TValue(""), "Tipo")
            cas.AddWhen(New TValue("1"), New TValue("Bandeja"))
            cas.AddWhen(New TValue("2"), New TValue("Corrugado"))
            cas.AddWhen(New TValue("3"), New TValue("Hielera"))

            ' Left join on all five key columns, so a header with no detail rows still returns one
            ' row whose Codigo and Descripcion are null.
            Dim join1 As New TJoin(TTipoJoin.Left, "Inv_Envio_Empaque_Detalle", "IEED", True)
            With join1
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Suc_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "CEDI_Destino_Id"))
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Bodega_Destino_Id"))
                .Where(New TField("IEEE", "Envio_Id"), _
                      OperadoresFiltros.Igual, _
                      New TField("IEED", "Envio_Id"))
            End With

            ' Package descriptions come from Inv_Empaque matched by company and package code; a
            ' code missing from that catalog keeps the detail row with a null description.
            Dim join2 As New TJoin(TTipoJoin.Left, "Inv_Empaque", "IE", True)
            With join2
                .Where(New TField("IEED", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Emp_Id"))
                .Where(New TField("IEED", "Empaque_Codigo"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Empaque_Codigo"))
            End With

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("IEEE", "CEDI_Destino_Id", "CEDI"))
                .Selected(New TField("IEEE", "Bodega_Destino_Id", "Bodega"))
                .Selected(New TField("IEEE", "Envio_Estado", "Estado"))
                .Selected(New TField("IEEE", "Envio_Fecha_Aplica", "Fecha_Aplicacion"))
                .Selected(New TField("IEED", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("IE", "Empaque_Descripcion", "Descripcion"))
                .Selected(cas)

                .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
                .From(join1)
                .From(join2)

                ' The filter omits CEDI_Destino_Id and Bodega_Destino_Id, so the shipment is found
                ' by company, branch and Envio_Id alone.
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Emp_Id))
                .Where(New TField("IEEE", "Suc_Id"), _
                        OperadoresFiltros.Igual, _
                       New TValue(_Cols.Suc_Id))
                .Where(New TField("IEEE", "Envio_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Envio_Id))

                ' Only shipments not yet received can be loaded here; a shipment in RE gives zero
                ' rows and the "No hay datos" path.
                .Where(New TField("IEEE", "Envio_Estado"), _
                        OperadoresFiltros.En, _
                       New TConjuntoString("GU','AP"))

                If .Open Then
                    ' Zero rows is a failure for this method: it returns False and resets _Cols,
                    ' whereas on success _Cols keeps its keys for a following Modify or
                    ' Aplicar_Envio_CEDI.
                    If .RowCount > 0 Then
                        _Eof = False
                        ' Clear runs before the new table is added, so _Data never holds the
                        ' tables of an earlier query.
                        Clear()

                        _Data.Tables.Add(.Data)

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    Throw New Exception("ListKey: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Lists shipment headers of one company and branch created within a date range and,
    ''' optionally, a single state; it succeeds even with no rows and signals that through _Eof.
    ''' </summary>
    Public Overrides Function List(pParam As ParamFilter) As Boolean
        Try
            ' The Sucursal join matches S.Suc_Id to the header's CEDI_Destino_Id, so the column
            ' labeled CEDI is the destination's name, not the origin branch's.
            Dim Join1 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With Join1
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Emp_Id"))
                .Where(New TField("IEEE", "Cedi_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Suc_Id"))
            End With

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("IEEE", "Envio_Id", "Envio"))
                .Selected(New TField("S", "Suc_Nombre", "CEDI"))
                .Selected(New TField("IEEE", "Envio_Fecha_Crea", "Fecha"))
                .Selected(New TField("IEEE", "Envio_Estado", "Estado"))
                .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
                .From(Join1)

                .Where(New TField("IEEE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("IEEE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(pParam.Sucursal))
                .Where(New TField("IEEE", "Envio_Fecha_Crea"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                ' Upper bound is FechaHasta plus one day, exclusive; when FechaHasta has no time
                ' of day, every row created during that whole last day is included, for example a
                ' creation at 23:59 on FechaHasta.
                .Where(New TField("IEEE", "Envio_Fecha_Crea"), OperadoresFiltros.Menor, New TValue(pParam.FechaHasta.AddDays(1)))

                ' Estado "TO" means no single state: it is replaced by the pair GU and AP, so
                ' received shipments (RE) never show up in this list.
                If pParam.Estado <> "TO" Then
                    .Where(New TField("IEEE", "Envio_Estado"), OperadoresFiltros.Igual, New TValue(pParam.Estado))
                Else
                    .Where(New TField("IEEE", "Envio_Estado"), OperadoresFiltros.En, New TConjuntoString("GU','AP"))
                End If
                
                ' Sorted by creation date and then Envio_Id, which keeps shipments created at the
                ' same instant in a stable order.
                .OrdenBy(New TField("IEEE", "Envio_Fecha_Crea"), TipoOrden.Ascendente)
                .OrdenBy(New TField("IEEE", "Envio_Id"), TipoOrden.Ascendente)

                If .Open Then
                    ' An empty result is still success here: _Eof becomes True and the empty table
                    ' is stored in _Data.
                    _Eof = .RowCount <= 0
                    Clear()

                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    ' The record is reset after a list, so a following key-based call needs its
                    ' keys set again.
                    _Cols.Initialize()

                    Return True
                Else
                    Throw New Exception("List: " & .MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loading a record only resets _Cols to its initial values; no row data is copied from _Data
    ''' into it.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
    End Sub

    ''' <summary>
    ''' Computes the next Envio_Id as MAX(Envio_Id) + 1 within the company and branch of _Cols, so
    ''' numbering restarts per branch and ignores the destination columns.
    ''' </summary>
    Protected Overrides Function GetNext_Identity() As Long
        Dim Query As New TQuery(_Transaccion.Conexion)
        With Query
            ' MAX over zero rows still returns one row with a null value, which is why Rows(0) can
            ' be read without a count check.
            .Selected(New TMax(New TField("IEEE", "Envio_Id"), "Maximo"))
            .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
            .Where(New TField("IEEE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            .Where(New TField("IEEE", "Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))

            If .Open Then
                ' A branch with no shipments yet gets id 1; otherwise a maximum of 41, for
                ' example, gives 42.
                If IsDBNull(.Data.Rows(0).Item("Maximo")) Then Return 1
                Return .Data.Rows(0).Item("Maximo") + 1
            Else
                ' Unlike the list methods, this one throws instead of returning False;
                ' Insertar_Encabezado catches it and turns it into _MsgError.
                Throw New Exception(.MSG_Error)
            End If
        End With
    End Function

    ''' <summary>
    ''' Ships the packages: it rewrites the detail from _Cols.DtDetalle, queues one entry per row of
    ''' pDsEmpaques through pClsEmpaque, then moves the header to AP with the apply user and date,
    ''' all in one transaction.
    ''' </summary>
    Public Function Aplicar_Envio_CEDI(pDsEmpaques As DataSet, ByRef pClsEmpaque As TEmpaque) As Boolean
        Try
            _Transaccion.BeginTransaction()

            ' The detail is rewritten first from _Cols.DtDetalle, so the stored detail reflects
            ' the grid being applied before the queue entries are created.
            If Not Actualizar_Detalle() Then Throw New Exception(_MsgError)

            Dim row As DataRow = Nothing
            ' Every queue entry created by this method uses the type RUCE, the description "Envío
            ' Sucursal" and the origin branch with its CEDI as location.
            Dim Cola_Tipo_Recepcion As String = "RUCE"

            ' Only the Codigo column of each row is used; pDsEmpaques must contain that column or
            ' the loop throws and everything written through _Transaccion rolls back.
            For Each row In pDsEmpaques.Tables(0).Rows
                If Not pClsEmpaque.Inserta_Cola_Empaque(_Cols.Emp_Id, _
                                                       _Cols.Suc_Id, _
                                                       _Cols.CEDI_Destino_Id, _
                                                       _Cols.Envio_Id, _
                                                       0, _
                                                       "Envío Sucursal", _
                                                       row.Item("Codigo").ToString(), _
                                                       Cola_Tipo_Recepcion, _
                                                       _Cols.Usuario_Id, _
                                                       "") Then Throw New Exception(_MsgError)
            Next

            ' The state is set on _Cols before the update, since Actualizar_Encabezado writes
            ' Envio_Estado from the record.
            _Cols.Estado = "AP"
            ' pAplicarEnvio True with pRecibeEmpaques False makes the header store
            ' Envio_Usuario_Aplica and Envio_Fecha_Aplica; that date is what the reception list
            ' and its date range later filter on.
            If Not Actualizar_Encabezado(True, False, False) Then Throw New Exception(_MsgError)


            _Transaccion.Commit()

            _MsgError = String.Empty
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' CEDI-side list: shipments addressed to pParam.CEDI whose apply date falls in the range, with
    ''' the origin branch name and a readable state.
    ''' </summary>
    Public Function Lista_Envio_para_Recepcion(pParam As ParamFilter) As Boolean
        Try


            ' Only AP and RE get labels (POR RECIBIR, RECIBIDO); any other state shows as empty
            ' text.
            Dim cas As New TCase(New TField("IEEE", "Envio_Estado"), New TValue(""), "Estado")
            cas.AddWhen(New TValue("AP"), New TValue("POR RECIBIR"))
            cas.AddWhen(New TValue("RE"), New TValue("RECIBIDO"))

            ' Here the Sucursal join uses the header's Suc_Id, so the name shown is the origin
            ' branch, unlike List, which shows the destination.
            Dim Join1 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With Join1
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Suc_Id"))
            End With
          

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("IEEE", "Envio_Id", "Envio"))
                .Selected(New TField("S", "Suc_Nombre", "Sucursal"))
                .Selected(New TField("IEEE", "Envio_Fecha_Aplica", "Fecha"))
                .Selected(cas)
                ' The raw Suc_Id is returned next to the name so the caller can pass it back as a
                ' key for ListKey_Recepcion.
                .Selected(New TField("IEEE", "Suc_Id"))

                .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
                .From(Join1)

                .Where(New TField("IEEE", "Emp_Id"), OperadoresFiltros.Igual, New TValue(pParam.Empresa))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), OperadoresFiltros.Igual, New TValue(pParam.CEDI))
                ' Filters on the apply date, so shipments never applied (null Envio_Fecha_Aplica)
                ' cannot match; FechaHasta plus one day, exclusive, again covers the whole last
                ' day.
                .Where(New TField("IEEE", "Envio_Fecha_Aplica"), OperadoresFiltros.MayorOIgual, New TValue(pParam.FechaDesde))
                .Where(New TField("IEEE", "Envio_Fecha_Aplica"), OperadoresFiltros.Menor, New TValue(pParam.FechaHasta.AddDays(1)))
                
                ' "TO" widens the filter to AP and RE, the only states that have reached the
                ' destination.
                If pParam.Estado <> "TO" Then
                    .Where(New TField("IEEE", "Envio_Estado"), OperadoresFiltros.Igual, New TValue(pParam.Estado))
                Else
                    .Where(New TField("IEEE", "Envio_Estado"), OperadoresFiltros.En, New TConjuntoString("AP','RE"))
                End If
                
                .OrdenBy(New TField("IEEE", "Envio_Fecha_Aplica"), TipoOrden.Ascendente)
                .OrdenBy(New TField("IEEE", "Envio_Id"), TipoOrden.Ascendente)

                If .Open Then
                    _Eof = .RowCount <= 0
                    Clear()

                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    _Cols.Initialize()

                    Return True
                Else
                    Throw New Exception("Lista_Envio_para_Recepcion: " & .MSG_Error)
                End If
            End With
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the packages of one shipment for reception, including each detail's Empaque_Recibido
    ''' flag, plus the origin branch and destination warehouse names.
    ''' </summary>
    Public Function ListKey_Recepcion() As Boolean
        Try

            Dim cas As New TCase(New TField("IE", "Empaque_Tipo"), New TValue(""), "Tipo")
            cas.AddWhen(New TValue("1"), New TValue("Bandeja"))
            cas.AddWhen(New TValue("2"), New TValue("Corrugado"))
            cas.AddWhen(New TValue("3"), New TValue("Hielera"))

            Dim join1 As New TJoin(TTipoJoin.Left, "Inv_Envio_Empaque_Detalle", "IEED", True)
            With join1
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Suc_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "CEDI_Destino_Id"))
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Bodega_Destino_Id"))
                .Where(New TField("IEEE", "Envio_Id"), _
                      OperadoresFiltros.Igual, _
                      New TField("IEED", "Envio_Id"))
            End With

            ' Sucursal is joined by the origin Suc_Id, giving the Sucursal_Nombre column.
            Dim join2 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With join2
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Suc_Id"))

            End With

            ' Bodega is matched by company, destination CEDI (as B.Suc_Id) and destination
            ' warehouse, so the warehouse name belongs to that CEDI.
            Dim join3 As New TJoin(TTipoJoin.Left, "Bodega", "B", True)
            With join3
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("B", "Emp_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("B", "Suc_Id"))
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                      OperadoresFiltros.Igual, _
                      New TField("B", "Bodega_Id"))

            End With

            Dim join4 As New TJoin(TTipoJoin.Left, "Inv_Empaque", "IE", True)
            With join4
                .Where(New TField("IEED", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Emp_Id"))
                .Where(New TField("IEED", "Empaque_Codigo"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Empaque_Codigo"))
            End With

            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("IEEE", "Suc_Id", "Sucursal"))
                .Selected(New TField("S", "Suc_Nombre", "Sucursal_Nombre"))
                .Selected(New TField("IEEE", "Bodega_Destino_Id", "Bodega"))
                .Selected(New TField("B", "Bodega_Nombre", "Bodega_Nombre"))
                .Selected(New TField("IEEE", "Envio_Estado", "Estado"))
                .Selected(New TField("IEED", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("IE", "Empaque_Descripcion", "Descripcion"))
                .Selected(cas)
                .Selected(New TField("IEED", "Empaque_Recibido", "Recibido"))

                .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
                .From(join1)
                .From(join2)
                .From(join3)
                .From(join4)

                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Emp_Id))
                .Where(New TField("IEEE", "Suc_Id"), _
                        OperadoresFiltros.Igual, _
                       New TValue(_Cols.Suc_Id))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.CEDI_Destino_Id))

                ' Headers with Bodega_Destino_Id equal to 0 are excluded, so a shipment without a
                ' destination warehouse returns no rows here.
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                      OperadoresFiltros.Diferente, _
                     New TValue(0))

                .Where(New TField("IEEE", "Envio_Id"), _
                    OperadoresFiltros.Igual, _
                    New TValue(_Cols.Envio_Id))
                ' Only AP and RE qualify, so a shipment still in GU gives "No hay datos" and a
                ' False result.
                .Where(New TField("IEEE", "Envio_Estado"), _
                        OperadoresFiltros.En, _
                       New TConjuntoString("AP','RE"))


                If .Open Then
                    ' As in ListKey, no rows resets _Cols and returns False, while success keeps
                    ' the keys in _Cols for Aplicar_Recepcion_CEDI.
                    If .RowCount > 0 Then
                        _Eof = False
                        Clear()

                        _Data.Tables.Add(.Data)

                        Return True
                    Else
                        _Eof = True
                        _MsgError = "No hay datos"
                        _Cols.Initialize()

                        Return False
                    End If
                Else
                    Throw New Exception("ListKey_Recepcion: " & .MSG_Error)
                End If

            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Receives a shipment: for each package row it queues an entry and marks the detail line
    ''' received or missing, then moves the header to RE with the receive user and date, all in one
    ''' transaction.
    ''' </summary>
    Public Function Aplicar_Recepcion_CEDI(pDsEmpaques As DataSet, ByRef pClsEmpaque As TEmpaque) As Boolean
        Try
            _Transaccion.BeginTransaction()

            Dim row As DataRow = Nothing
            Dim zSuc_Id As Integer = 0
            Dim zCEDI_Id As Integer = 0
            Dim Cola_Tipo_Recepcion As String = String.Empty

            ' pDsEmpaques must have Recibido and Codigo columns; CBool on a null Recibido throws,
            ' which rolls back everything done so far through _Transaccion.
            For Each row In pDsEmpaques.Tables(0).Rows
                ' A received package is queued at the CEDI itself: with Suc_Id 5 and
                ' CEDI_Destino_Id 20, the call gets location 20, CEDI 0 and type "CEDI".
                If CBool(row.Item("Recibido")) Then
                    zSuc_Id = _Cols.CEDI_Destino_Id
                    zCEDI_Id = 0
                    Cola_Tipo_Recepcion = "CEDI"
                Else
                    ' A missing package is queued at the origin branch instead: for the same
                    ' example, location 5, CEDI 20 and type "PEAN".
                    zSuc_Id = _Cols.Suc_Id
                    zCEDI_Id = _Cols.CEDI_Destino_Id
                    Cola_Tipo_Recepcion = "PEAN"
                End If
                If Not pClsEmpaque.Inserta_Cola_Empaque(_Cols.Emp_Id, _
                                                       zSuc_Id, _
                                                       zCEDI_Id, _
                                                       _Cols.Envio_Id, _
                                                       0, _
                                                       "Recepción CEDI", _
                                                       row.Item("Codigo").ToString(), _
                                                       Cola_Tipo_Recepcion, _
                                                       _Cols.Usuario_Id, _
                                                       "") Then Throw New Exception(_MsgError)

                ' Received is passed as Cola_Tipo_Recepcion = "CEDI", which equals the row's
                ' Recibido value, so the stored flag matches the branch chosen above.
                If Not Actualiza_Empaque_A_Recibido(_Cols.Emp_Id, _
                                                    _Cols.Suc_Id, _
                                                    _Cols.CEDI_Destino_Id, _
                                                    _Cols.Bodega_Destino_Id, _
                                                    _Cols.Envio_Id, _
                                                    row.Item("Codigo").ToString(), _
                                                    Cola_Tipo_Recepcion = "CEDI") Then Throw New Exception(_MsgError)
            Next

            ' Set before the update because Actualizar_Encabezado writes Envio_Estado from _Cols.
            _Cols.Estado = "RE"
            ' Both flags True make the header store Envio_Usuario_Recibe and Envio_Fecha_Recibe
            ' and leave the apply user and date unchanged.
            If Not Actualizar_Encabezado(True, True, False) Then Throw New Exception(_MsgError)


            _Transaccion.Commit()

            _MsgError = String.Empty
            Return True

        Catch ex As Exception
            _Transaccion.RollBack()
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gathers the rows for printing one shipment, identified by all five keys from _Cols, with
    ''' origin, CEDI and warehouse names and readable state, type and receipt labels.
    ''' </summary>
    Public Function Obtener_Datos_Impresion() As Boolean
        Try

            ' Maps GU to Guardado, AP to Aplicado and RE to Recibido; any other state prints
            ' empty.
            Dim cas As New TCase(New TField("IEEE", "Envio_Estado"), New TValue(""), "Estado")
            cas.AddWhen(New TValue("GU"), New TValue("Guardado"))
            cas.AddWhen(New TValue("AP"), New TValue("Aplicado"))
            cas.AddWhen(New TValue("RE"), New TValue("Recibido"))

            Dim cas2 As New TCase(New TField("IE", "Empaque_Tipo"), New TValue(""), "Tipo")
            ' This CASE compares Empaque_Tipo with numeric 1, 2 and 3, while ListKey and
            ' ListKey_Recepcion compare with the strings "1", "2" and "3".
            cas2.AddWhen(New TValue(1), New TValue("Bandeja"))
            cas2.AddWhen(New TValue(2), New TValue("Corrugado"))
            cas2.AddWhen(New TValue(3), New TValue("Hielera"))

            ' A detail whose Empaque_Recibido equals 1 prints Recibido; every other value,
            ' including 0 and null, prints the default Faltante.
            Dim cas3 As New TCase(New TField("IEED", "Empaque_Recibido"), New TValue("Faltante"), "Recibido")
            cas3.AddWhen(New TValue(1), New TValue("Recibido"))

            Dim join1 As New TJoin(TTipoJoin.Left, "Inv_Envio_Empaque_Detalle", "IEED", True)
            With join1
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Suc_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "CEDI_Destino_Id"))
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Bodega_Destino_Id"))
                .Where(New TField("IEEE", "Envio_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IEED", "Envio_Id"))
            End With

            Dim join2 As New TJoin(TTipoJoin.Left, "INV_Empaque", "IE", True)
            With join2
                .Where(New TField("IEED", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Emp_Id"))
                .Where(New TField("IEED", "Empaque_Codigo"), _
                       OperadoresFiltros.Igual, _
                       New TField("IE", "Empaque_Codigo"))
            End With

            ' Sucursal is joined twice under two aliases: S by the origin Suc_Id and C (next) by
            ' CEDI_Destino_Id, which gives separate Sucursal and CEDI name columns.
            Dim join3 As New TJoin(TTipoJoin.Left, "Sucursal", "S", True)
            With join3
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Emp_Id"))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("S", "Suc_Id"))
            End With

            Dim join4 As New TJoin(TTipoJoin.Left, "Sucursal", "C", True)
            With join4
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("C", "Emp_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("C", "Suc_Id"))
            End With


            Dim join5 As New TJoin(TTipoJoin.Left, "Bodega", "B", True)
            With join5
                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("B", "Emp_Id"))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("B", "Suc_Id"))
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TField("B", "Bodega_Id"))
            End With


            Dim Query As New TQuery(_Transaccion.Conexion)
            With Query
                .Selected(New TField("S", "Suc_Nombre", "Sucursal"))
                .Selected(New TField("C", "Suc_Nombre", "CEDI"))
                .Selected(New TField("B", "Bodega_Nombre", "Bodega"))
                .Selected(New TField("IEEE", "Envio_Id", "Envio"))
                .Selected(cas)
                .Selected(New TField("IEEE", "Envio_Fecha_Aplica", "Fecha_Aplicacion"))
                .Selected(New TField("IE", "Empaque_Codigo", "Codigo"))
                .Selected(New TField("IE", "Empaque_Descripcion", "Descripcion"))
                .Selected(cas2)
                .Selected(cas3)

                .From(New TFrom("Inv_Envio_Empaque_Encabezado", "IEEE", True))
                .From(join1)
                .From(join2)
                .From(join3)
                .From(join4)
                .From(join5)

                .Where(New TField("IEEE", "Emp_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Emp_Id))
                .Where(New TField("IEEE", "Suc_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Suc_Id))
                .Where(New TField("IEEE", "CEDI_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.CEDI_Destino_Id))
                ' No state filter here, so a shipment can be printed in any state, but
                ' Bodega_Destino_Id must match exactly, so _Cols needs the destination warehouse
                ' loaded.
                .Where(New TField("IEEE", "Bodega_Destino_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Bodega_Destino_Id))
                .Where(New TField("IEEE", "Envio_Id"), _
                       OperadoresFiltros.Igual, _
                       New TValue(_Cols.Envio_Id))

                If .Open Then
                    ' Like List, an empty result still returns True with _Eof set, and _Cols is
                    ' reset afterwards.
                    _Eof = .RowCount <= 0
                    Clear()

                    _Data.Tables.Add(.Data)
                    _MsgError = String.Empty
                    _Cols.Initialize()

                    Return True
                Else
                    Throw New Exception("Obtener_Datos_Impresion: " & .MSG_Error)
                End If
            End With

        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

#Region "Metodos privados"

    ''' <summary>
    ''' Writes the header row with a fresh Envio_Id; runs inside the caller's transaction, which
    ''' also covers the MAX read that produced the id.
    ''' </summary>
    Private Function Insertar_Encabezado() As Boolean
        Try
            Dim ins As New TInsert(_Transaccion.Conexion)

            ' The new id is stored in _Cols before the insert so Insertar_Detalle, called next by
            ' Insert, writes the same Envio_Id.
            _Cols.Envio_Id = GetNext_Identity()

            With ins
                .Table = "Inv_Envio_Empaque_Encabezado"
                .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                .Into("CEDI_Destino_Id", New TValue(_Cols.CEDI_Destino_Id))
                .Into("Bodega_Destino_Id", New TValue(_Cols.Bodega_Destino_Id))
                .Into("Envio_Id", New TValue(_Cols.Envio_Id))
                .Into("Envio_Estado", New TValue(_Cols.Estado))

                .Into("Envio_Usuario_Crea", New TValue(_Cols.Usuario_Id))
                ' Creation and update dates come from the database server's GetDate(), not from
                ' the client clock.
                .Into("Envio_Fecha_Crea", New TField("", "GetDate()"))
                .Into("Envio_Fec_Actualizacion", New TField("", "GetDate()"))


                If .Execute Then
                    Return True
                Else
                    Throw New Exception("Insertar_Encabezado: " & .MSG_Error)
                End If
            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Inserts one detail row per row of _Cols.DtDetalle under the current destination and
    ''' Envio_Id; an empty table inserts nothing and still returns True.
    ''' </summary>
    Private Function Insertar_Detalle() As Boolean
        Try
            Dim row As DataRow = Nothing
            Dim Contador As Integer = 1
            Dim _Ins As New TInsert(_Transaccion.Conexion)

            For Each row In _Cols.DtDetalle.Rows

                With _Ins
                    ' One TInsert object is reused for every row, so it is cleared each time to
                    ' drop the previous row's columns and values.
                    .Clear()
                    .Table = "Inv_Envio_Empaque_Detalle"

                    .Into("Emp_Id", New TValue(_Cols.Emp_Id))
                    .Into("Suc_Id", New TValue(_Cols.Suc_Id))
                    .Into("CEDI_Destino_Id", New TValue(_Cols.CEDI_Destino_Id))
                    .Into("Bodega_Destino_Id", New TValue(_Cols.Bodega_Destino_Id))
                    .Into("Envio_Id", New TValue(_Cols.Envio_Id))
                    .Into("Detalle_Id", New TValue(Contador))
                    ' Each DtDetalle row must have a Codigo column; a missing column throws and
                    ' ends the loop with False.
                    .Into("Empaque_Codigo", New TValue(row.Item("Codigo")))

                    If Not .Execute Then Throw New Exception("Insertar_Detalle: " & .MSG_Error)
                End With

                Contador += 1
            Next

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Updates the header and optionally deletes its detail; pEliminarDetalle removes the detail
    ''' rows, pAplicarEnvio adds a user and date, and pRecibeEmpaques chooses the receive pair
    ''' instead of the apply pair.
    ''' </summary>
    Private Function Actualizar_Encabezado(pAplicarEnvio As Boolean, pRecibeEmpaques As Boolean, pEliminarDetalle As Boolean) As Boolean
        Try
            If pEliminarDetalle Then
                Dim zDel As New TDelete(_Transaccion.Conexion)
                With zDel
                    .Table = "Inv_Envio_Empaque_Detalle"
                    .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                    .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                    ' Detail rows are found with the previous destination values, since they were
                    ' stored under the destination in effect before this edit.
                    .Where(New TField("CEDI_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Destino_Anterior))
                    .Where(New TField("Bodega_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Destino_Anterior))
                    .Where(New TField("Envio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Envio_Id))

                    If Not .Execute Then Throw New Exception(.MSG_Error)
                End With
            End If

            Dim _Mod As New TUpdate(_Transaccion.Conexion)

            With _Mod
                .Table = "Inv_Envio_Empaque_Encabezado"
                .SetValue("CEDI_Destino_Id", New TValue(_Cols.CEDI_Destino_Id))
                .SetValue("Bodega_Destino_Id", New TValue(_Cols.Bodega_Destino_Id))
                .SetValue("Envio_Estado", New TValue(_Cols.Estado))

                ' With pAplicarEnvio False the flag pRecibeEmpaques is ignored and only the
                ' destination, state and update date change, which is how Modify calls it.
                If pAplicarEnvio Then
                    If Not pRecibeEmpaques Then
                        .SetValue("Envio_Usuario_Aplica", New TValue(_Cols.Usuario_Id))
                        .SetValue("Envio_Fecha_Aplica", New TField("", "GetDate()"))
                    Else
                        .SetValue("Envio_Usuario_Recibe", New TValue(_Cols.Usuario_Id))
                        .SetValue("Envio_Fecha_Recibe", New TField("", "GetDate()"))
                    End If

                End If

                .SetValue("Envio_Fec_Actualizacion", New TField("", "GetDate()"))

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' The header is located by its previous destination while the SET clause writes
                ' the new one, so a changed CEDI or warehouse moves the row to its new key; the
                ' Anterior fields must therefore match the stored row.
                .Where(New TField("CEDI_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Destino_Anterior))
                .Where(New TField("Bodega_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Destino_Anterior))
                .Where(New TField("Envio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Envio_Id))

                If .Execute Then
                    Return True
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces the detail: deletes all lines stored under the previous destination, then reinserts
    ''' _Cols.DtDetalle under the current destination through Insertar_Detalle.
    ''' </summary>
    Private Function Actualizar_Detalle() As Boolean
        Try
            Dim _Del As New TDelete(_Transaccion.Conexion)

            With _Del
                .Table = "Inv_Envio_Empaque_Detalle"
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Suc_Id))
                ' The delete uses the previous destination, so when the destination changes, rows
                ' under the old key are removed and new ones written under the new key.
                .Where(New TField("CEDI_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Destino_Anterior))
                .Where(New TField("Bodega_Destino_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Bodega_Destino_Anterior))
                .Where(New TField("Envio_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Envio_Id))

                If .Execute Then
                    ' Insertar_Detalle runs only after a successful delete, so the numbering from
                    ' 1 cannot collide with lines left from before.
                    If Not Insertar_Detalle() Then Throw New Exception(_MsgError)
                Else
                    Throw New Exception(.MSG_Error)
                End If

            End With

            Return True
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets Empaque_Recibido for the detail lines of one package code within a shipment; if the
    ''' same code appears on several lines, all of them get the same value.
    ''' </summary>
    Private Function Actualiza_Empaque_A_Recibido(pEmp_Id As Integer, _
                           pSuc_Id As Integer, _
                           pCEDI_Destino_Id As Integer, _
                           pBodega_Destino_Id As Integer, _
                           pEnvio_Id As Integer, _
                           pEmpaque_Codigo As String, _
                           pRecibido As Boolean) As Boolean
        Try
            Dim _Mod As New TUpdate(_Transaccion.Conexion)


            With _Mod
                .Table = "Inv_Envio_Empaque_Detalle"
                .SetValue("Empaque_Recibido", New TValue(pRecibido))
                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("CEDI_Destino_Id"), OperadoresFiltros.Igual, New TValue(pCEDI_Destino_Id))
                ' Matched by the current destination values, so the lines must already be stored
                ' under that destination, as Aplicar_Recepcion_CEDI expects after
                ' ListKey_Recepcion.
                .Where(New TField("Bodega_Destino_Id"), OperadoresFiltros.Igual, New TValue(pBodega_Destino_Id))
                .Where(New TField("Envio_Id"), OperadoresFiltros.Igual, New TValue(pEnvio_Id))
                .Where(New TField("Empaque_Codigo"), OperadoresFiltros.Igual, New TValue(pEmpaque_Codigo))

                If Not .Execute Then
                    Throw New Exception(.MSG_Error)
                End If

            End With

            Return True
        Catch ex As Exception
            ' Unlike the other private helpers, this one also logs through Save_Msg, so a failure
            ' inside Aplicar_Recepcion_CEDI is logged both here and in the caller's Catch.
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region
End Class
