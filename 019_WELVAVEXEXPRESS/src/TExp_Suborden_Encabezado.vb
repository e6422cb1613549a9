' Reads and updates rows of the Exp_Suborden_Encabezado table through the WELVAVEX query builders,
' and every query here left-joins Exp_Estatus on company and status id to add Estatus_Nombre.
' Query keys live in the shared _Cols record: callers fill it through Col, then ListKey loads one
' matching row back into that same record via Record_Load. The two ListaPorOrden overloads build a
' fresh list of records from Emp_Id, CC_ID and either a given order id or optional order, branch
' and status filters. Borrar_Orden and Modifica_OrdenEstado take their keys as arguments and
' change only status and date columns. Failures return False or Nothing, with the text left in
' _MsgError.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas

Public Class TExp_Suborden_Encabezado
    Inherits TManagerTable

    ''' <summary>
    ''' Serves two roles: its Emp_Id, Suc_Id, Orden_Id and CC_ID are the filter input for the
    ''' queries, and ListKey overwrites it with the loaded row.
    ''' </summary>
    Private _Cols As TRegExp_Suborden_Encabezado = New TRegExp_Suborden_Encabezado()

    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
    End Sub

    ''' <summary>
    ''' Exposes the same instance the queries read, so setting fields on Col before calling ListKey
    ''' or ListaPorOrden changes their filters; assigning a new record replaces that shared state.
    ''' </summary>
    Public Property Col As TRegExp_Suborden_Encabezado
        Get
            Return _Cols
        End Get
        Set(value As TRegExp_Suborden_Encabezado)
            _Cols = value
        End Set
    End Property


    Public Overrides Function Insert() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Remove() As Boolean
        Throw New NotImplementedException
    End Function

    Public Overrides Function Modify() As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Looks up the suborder identified by all four keys in _Cols. True means a row was found and
    ''' copied into _Cols; False covers both no match and a failed query.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Dim vSql As TQuery
        Dim vJoin As TJoin
        Try

            vSql = New TQuery(Me._Transaccion.Conexion)

            ' A left join keeps suborders whose status has no row in Exp_Estatus; for those,
            ' Estatus_Nombre comes back null.
            vJoin = New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            vJoin.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            vJoin.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))

            With vSql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_ID"))
                .Selected(New TField("A", "Suborden_Total"))
                .Selected(New TField("A", "Estatus_Id"))
                .Selected(New TField("A", "Suborden_Fec_Activar"))
                .Selected(New TField("A", "Suborden_Fec_Despacho"))
                .Selected(New TField("A", "Suborden_Mov_Bodega"))
                .Selected(New TField("A", "Suborden_Mov_Id"))
                .Selected(New TField("A", "Suborden_Fec_Imprime"))
                .Selected(New TField("ES", "Estatus_Nombre"))

                .From(New TFrom("Exp_Suborden_Encabezado", "A", True))
                .From(vJoin)

                ' All four keys are always added as equality filters, so a zero or unset key is
                ' compared as is rather than skipped, unlike the optional filters in the status
                ' overload of ListaPorOrden.
                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Orden_Id))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.CC_ID))

            End With

            ' Open runs the query; a False here means the query itself failed, which is logged
            ' through Save_Msg under "ListKey" and also kept in _MsgError.
            If vSql.Open Then
                If vSql.RowCount > 0 Then
                    ' _Eof separates the outcomes: it is set False here and True for an empty
                    ' result, but stays untouched when the query fails, so after a False return a
                    ' caller can tell no data from an error.
                    Me._Eof = False
                    ' Record_Load reads table 0, row 0 of _Data, so the result must be the table
                    ' at index 0 after this Clear; only the first row is copied even if several
                    ' rows match.
                    Me.Clear()
                    Me._Data.Tables.Add(vSql.Data)
                    Record_Load()
                    Return True
                Else
                    Me._Eof = True
                    Me._MsgError = "No hay datos"
                    ' Initialize runs on _Cols only for an empty result; a failed query leaves the
                    ' record as it was.
                    Me._Cols.Initialize()
                    Return False
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "ListKey")
                Me._MsgError = vSql.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Returns every suborder of order pOrdenId for the Emp_Id and CC_ID held in _Cols; Suc_Id is
    ''' not filtered, so suborders of all branches come back. The result is an empty list when
    ''' nothing matches and Nothing when the query or mapping fails, so callers must check for
    ''' Nothing before iterating.
    ''' </summary>
    Public Function ListaPorOrden(pOrdenId As Integer) As List(Of TRegExp_Suborden_Encabezado)

        Dim Lista As List(Of TRegExp_Suborden_Encabezado) = Nothing

        Try
            Dim vSql As TQuery
            Dim vJoin As TJoin

            vSql = New TQuery(Me._Transaccion.Conexion)

            vJoin = New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            vJoin.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            vJoin.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))

            With vSql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_ID"))
                .Selected(New TField("A", "Suborden_Total"))
                .Selected(New TField("A", "Estatus_Id"))
                .Selected(New TField("A", "Suborden_Fec_Activar"))
                .Selected(New TField("A", "Suborden_Fec_Despacho"))
                .Selected(New TField("A", "Suborden_Mov_Bodega"))
                .Selected(New TField("A", "Suborden_Mov_Id"))
                .Selected(New TField("A", "Suborden_Fec_Imprime"))
                .Selected(New TField("ES", "Estatus_Nombre"))

                .From(New TFrom("Exp_Suborden_Encabezado", "A", True))
                .From(vJoin)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrdenId))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.CC_ID))

            End With

            ' Each row is projected into a new TRegExp_Suborden_Encabezado with the same
            ' column-to-field mapping as Record_Load, so _Cols itself is only read by this method.
            If vSql.Open Then
                If vSql.Data.Rows.Count > 0 Then
                    Dim _List = From d In vSql.Data.Rows Select
                                New TRegExp_Suborden_Encabezado With {
                                    .Emp_Id = d("Emp_Id"),
                                    .Suc_Id = d("Suc_Id"),
                                    .Orden_Id = d("Orden_Id"),
                                    .CC_ID = d("CC_ID"),
                                    .Suborden_Total = d("Suborden_Total"),
                                    .Estatus_Id = d("Estatus_Id"),
                                    .Fec_Activar = d("Suborden_Fec_Activar"),
                                    .Fec_Despacho = d("Suborden_Fec_Despacho"),
                                    .Mov_Bodega = d("Suborden_Mov_Bodega"),
                                    .Mov_Id = d("Suborden_Mov_Id"),
                                    .Fec_Imprime = d("Suborden_Fec_Imprime"),
                                    .EstatusNombre = d("Estatus_Nombre")
                                            }
                    Lista = _List.ToList()
                Else
                    Lista = New List(Of TRegExp_Suborden_Encabezado)
                End If
            Else
                ' Both overloads log under the same name "ListaPorOrden", so the log entry does
                ' not show which overload failed.
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "ListaPorOrden")
                Me._MsgError = vSql.MSG_Error
                Lista = Nothing
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaPorOrden")
            Me._MsgError = ex.Message
            Lista = Nothing
        End Try

        Return Lista

    End Function

    ''' <summary>
    ''' Builds the filter from _Cols: Emp_Id and CC_ID always, Suc_Id only when above zero, and the
    ''' status argument used in one of two ways depending on Orden_Id. Same empty-list versus
    ''' Nothing contract as the other overload.
    ''' </summary>
    Public Function ListaPorOrden(pEstados_Orden As String) As List(Of TRegExp_Suborden_Encabezado)

        Dim Lista As List(Of TRegExp_Suborden_Encabezado) = Nothing

        Try
            Dim vSql As TQuery
            Dim vJoin As TJoin

            vSql = New TQuery(Me._Transaccion.Conexion)

            vJoin = New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            vJoin.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TField("ES", "Emp_Id"))
            vJoin.Where(New TField("A", "Estatus_id"), OperadoresFiltros.Igual, New TField("ES", "Estatus_id"))

            With vSql
                .Selected(New TField("A", "Emp_Id"))
                .Selected(New TField("A", "Suc_Id"))
                .Selected(New TField("A", "Orden_Id"))
                .Selected(New TField("A", "CC_ID"))
                .Selected(New TField("A", "Suborden_Total"))
                .Selected(New TField("A", "Estatus_Id"))
                .Selected(New TField("A", "Suborden_Fec_Activar"))
                .Selected(New TField("A", "Suborden_Fec_Despacho"))
                .Selected(New TField("A", "Suborden_Mov_Bodega"))
                .Selected(New TField("A", "Suborden_Mov_Id"))
                .Selected(New TField("A", "Suborden_Fec_Imprime"))
                .Selected(New TField("ES", "Estatus_Nombre"))

                .From(New TFrom("Exp_Suborden_Encabezado", "A", True))
                .From(vJoin)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Emp_Id))
                'Orden
                If Me._Cols.Orden_Id > 0 Then
                    .Where(New TField("A", "Orden_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Orden_Id))
                    'Estados orden
                    If pEstados_Orden.Trim.Length > 0 Then
                        .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Parecido, New TValue(pEstados_Orden))
                    End If
                Else
                    '   -Estados orden
                    .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.En, New TConjunto(pEstados_Orden))
                End If
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.Igual, New TValue(Me._Cols.CC_ID))
                '   -Sucursal
                If Me._Cols.Suc_Id > 0 Then
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Me._Cols.Suc_Id))
                End If

            End With

            If vSql.Open Then
                If vSql.Data.Rows.Count > 0 Then
                    Dim _List = From d In vSql.Data.Rows Select
                                    New TRegExp_Suborden_Encabezado With {
                                        .Emp_Id = d("Emp_Id"),
                                        .Suc_Id = d("Suc_Id"),
                                        .Orden_Id = d("Orden_Id"),
                                        .CC_ID = d("CC_ID"),
                                        .Suborden_Total = d("Suborden_Total"),
                                        .Estatus_Id = d("Estatus_Id"),
                                        .Fec_Activar = d("Suborden_Fec_Activar"),
                                        .Fec_Despacho = d("Suborden_Fec_Despacho"),
                                        .Mov_Bodega = d("Suborden_Mov_Bodega"),
                                        .Mov_Id = d("Suborden_Mov_Id"),
                                        .Fec_Imprime = d("Suborden_Fec_Imprime"),
                                        .EstatusNombre = d("Estatus_Nombre")
                                    }
                    Lista = _List.ToList()
                Else
                    Lista = New List(Of TRegExp_Suborden_Encabezado)
                End If
            Else
                Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, vSql.MSG_Error, "ListaPorOrden")
                Me._MsgError = vSql.MSG_Error
                Lista = Nothing
            End If

        Catch ex As Exception
            Call WELVAVEX.MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaPorOrden")
            Me._MsgError = ex.Message
            Lista = Nothing
        End Try

        Return Lista

    End Function

    ''' <summary>
    ''' Sets Estatus_Id to "B" on the rows matching the four key arguments instead of deleting them,
    ''' so the rows stay in the table and the queries here still return them unless a status filter
    ''' excludes them.
    ''' </summary>
    Public Function Borrar_Orden(pEmp_Id As Integer, pSuc_Id As Integer, pCC_Id As Integer, pOrden_Id As Integer) As Boolean

        Try
            Dim vUpdate As TUpdate

            vUpdate = New TUpdate(Me._Transaccion.Conexion)
            vUpdate.Table = "Exp_Suborden_Encabezado"

            vUpdate.SetValue("Estatus_Id", New TValue("B"))

            vUpdate.Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
            vUpdate.Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
            vUpdate.Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
            vUpdate.Where(New TField("CC_ID"), OperadoresFiltros.Igual, New TValue(pCC_Id))

            ' Unlike the queries, failures here go only to _MsgError and not to Save_Msg; a False
            ' from Execute and a thrown exception both end as False. True reports only that
            ' Execute succeeded, not how many rows matched.
            If vUpdate.Execute Then
                Return True
            Else
                Me._MsgError = vUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sets the status to pEstado and stamps exactly one date column with a TGetDate value:
    ''' Suborden_Fec_Imprime when pImprime is True, otherwise Suborden_Fec_Despacho, so a call
    ''' without pImprime records a dispatch. Rows are chosen by the four key arguments, not by
    ''' _Cols.
    ''' </summary>
    Public Function Modifica_OrdenEstado(pEmp_Id As Integer, pSuc_Id As Integer, pCC_Id As Integer, pOrden_Id As Integer, pEstado As String, Optional pImprime As Boolean = False) As Boolean

        Try
            Dim vUpdate As New TUpdate(Me._Transaccion.Conexion)

            With vUpdate
                .Table = "Exp_Suborden_Encabezado"
                .SetValue("Estatus_Id", New TValue(pEstado))
                If pImprime Then
                    .SetValue("Suborden_Fec_Imprime", New TGetDate)
                Else
                    .SetValue("Suborden_Fec_Despacho", New TGetDate)
                End If

                .Where(New TField("Emp_Id"), OperadoresFiltros.Igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.Igual, New TValue(pSuc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.Igual, New TValue(pOrden_Id))
                .Where(New TField("CC_ID"), OperadoresFiltros.Igual, New TValue(pCC_Id))

            End With

            ' Same result contract as Borrar_Orden: error text goes only to _MsgError.
            If vUpdate.Execute Then
                Return True
            Else
                Me._MsgError = vUpdate.MSG_Error
                Return False
            End If

        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try


    End Function

    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Copies table 0, row 0 of _Data into _Cols after Initialize; it expects ListKey to have added
    ''' a non-empty table first, since with no table or row the indexing throws. The Suborden_
    ''' prefix is dropped for the date and movement fields, and Estatus_Nombre from the join feeds
    ''' EstatusNombre; keep this mapping in step with the two projections in ListaPorOrden.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        Me._Cols.Initialize()
        With Me._Data.Tables(0).Rows(0)
            Me._Cols.Emp_Id = .Item("Emp_Id")
            Me._Cols.Suc_Id = .Item("Suc_Id")
            Me._Cols.Orden_Id = .Item("Orden_Id")
            Me._Cols.CC_ID = .Item("CC_ID")
            Me._Cols.Suborden_Total = .Item("Suborden_Total")
            Me._Cols.Estatus_Id = .Item("Estatus_Id")
            Me._Cols.Fec_Activar = .Item("Suborden_Fec_Activar")
            Me._Cols.Fec_Despacho = .Item("Suborden_Fec_Despacho")
            Me._Cols.Mov_Bodega = .Item("Suborden_Mov_Bodega")
            Me._Cols.Mov_Id = .Item("Suborden_Mov_Id")
            Me._Cols.Fec_Imprime = .Item("Suborden_Fec_Imprime")
            Me._Cols.EstatusNombre = .Item("Estatus_Nombre")
        End With
    End Sub

End Class
