' Reads and updates rows of the Exp_Suborden_Encabezado_Par table, keyed by Emp_Id, Suc_Id,
' Orden_Id and CC_ID, through the TQuery and TUpdate builders run on _Transaccion.Conexion. Reads
' take their filter values from the record held in Col. ListKey loads one row back into Col
' through _Data and Record_Load, while the ListaPorOrden overloads return new record lists and
' leave Col as it was. The update methods take their keys either as arguments or from Col and
' change status, dates, movement numbers or picking fields. The query and update methods catch
' their own exceptions, returning False or Nothing with the text in _MsgError; the reads and the
' picking methods also log it through MENSAJES.Metodos.Save_Msg.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Public Class TExp_Suborden_Encabezado_Par
    Inherits TManagerTable

#Region "Constructor"
    ''' <summary>
    ''' Passes the connection to the base manager, and starts Col as a new record so callers can set
    ''' its key fields before calling ListKey, ListaPorOrden or Modifica_Estatus_Orden.
    ''' </summary>
    Public Sub New(ByVal pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegExp_Suborden_Encabezado_Par
    End Sub
#End Region

#Region "Propiedades"

    ''' <summary>
    ''' Record shared by the methods: it holds the filter keys the caller sets before the Col-based
    ''' reads and updates, and it receives the loaded row after a successful ListKey. Assigning a
    ''' new record through Col changes what those methods read.
    ''' </summary>
    Private _Cols As TRegExp_Suborden_Encabezado_Par
    Public Property Col() As TRegExp_Suborden_Encabezado_Par
        Get
            Return _Cols
        End Get
        Set(ByVal value As TRegExp_Suborden_Encabezado_Par)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Metodos Generador"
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
    ''' Looks up one suborder by all four keys taken from Col. On success the query result is added
    ''' to _Data and Record_Load copies the first row into Col, overwriting the keys the caller set
    ''' with the values stored in the row.
    ''' </summary>
    Public Overrides Function ListKey() As Boolean
        Try
            Dim _Dt As New TQuery(_Transaccion.Conexion)

            ' A left join keeps suborder rows whose Emp_Id and Estatus_id have no match in
            ' Exp_Estatus; for those rows Estatus_Nombre comes back as NULL.
            Dim joinTable01 As New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            joinTable01.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("ES", "Emp_Id"))
            joinTable01.Where(New TField("A", "Estatus_id"), OperadoresFiltros.igual, New TField("ES", "Estatus_id"))

            ' Record_Load reads each of these columns by name, so removing or renaming one here
            ' makes it throw when it reaches that column.
            _Dt.Selected(New TField("A", "Emp_Id"))
            _Dt.Selected(New TField("A", "Suc_Id"))
            _Dt.Selected(New TField("A", "Orden_Id"))
            _Dt.Selected(New TField("A", "CC_ID"))
            _Dt.Selected(New TField("A", "Suborden_Total"))
            _Dt.Selected(New TField("A", "Estatus_Id"))
            _Dt.Selected(New TField("A", "Suborden_Fec_Activar"))
            _Dt.Selected(New TField("A", "Suborden_Fec_Despacho"))
            _Dt.Selected(New TField("A", "Suborden_Mov_Bodega"))
            _Dt.Selected(New TField("A", "Suborden_Mov_Id"))
            _Dt.Selected(New TField("A", "Suborden_Fec_Imprime"))

            _Dt.Selected(New TField("ES", "Estatus_Nombre"))

            _Dt.From(New TFrom("Exp_Suborden_Encabezado_Par", "A", True))
            _Dt.From(joinTable01)

            ' All four key parts filter here, so a Col left at a default key (for example Suc_Id =
            ' 0) only matches rows that actually store that value.
            _Dt.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
            _Dt.Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
            _Dt.Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
            _Dt.Where(New TField("A", "CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_ID))

            ' _Eof is set only when the query ran and found nothing; after an open failure it
            ' keeps whatever value it had before, although both paths return False and fill
            ' _MsgError.
            If _Dt.Open Then
                If _Dt.RowCount > 0 Then
                    _Eof = False
                    ' Record_Load reads Tables(0).Rows(0) of _Data, so when several rows match
                    ' only the first one reaches Col.
                    Clear()
                    _Data.Tables.Add(_Dt.Data)
                    Record_Load()
                    Return True
                Else
                    ' A miss returns False with _Eof True and the fixed message in _MsgError, and
                    ' Col goes through Initialize as well.
                    _Eof = True
                    _MsgError = "No hay datos"
                    _Cols.Initialize()
                    Return False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Dt.MSG_Error, "ListKey")
                _MsgError = _Dt.MSG_Error
                Return False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListKey")
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    Public Overrides Function List(ByVal Param As ParamFilter) As Boolean
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Returns the suborders of the order in Col across all branches, because Suc_Id is not
    ''' filtered and Col.Suc_Id is ignored. Example: Emp_Id 1, Orden_Id 10, CC_ID 2 returns rows
    ''' with Suc_Id 3 and Suc_Id 4 alike. It gives an empty list when none match and Nothing when
    ''' the query fails or throws, so callers must test for Nothing apart from Count = 0. Neither
    ''' Col nor _Data is changed.
    ''' </summary>
    Public Function ListaPorOrden() As List(Of TRegExp_Suborden_Encabezado_Par)
        Dim _Retorno As List(Of TRegExp_Suborden_Encabezado_Par) = Nothing
        Try
            Dim _Dt As New TQuery(_Transaccion.Conexion)

            Dim joinTable01 As New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            joinTable01.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("ES", "Emp_Id"))
            joinTable01.Where(New TField("A", "Estatus_id"), OperadoresFiltros.igual, New TField("ES", "Estatus_id"))

            With _Dt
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

                .From(New TFrom("Exp_Suborden_Encabezado_Par", "A", True))
                .From(joinTable01)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_ID))
            End With


            If _Dt.Open() Then
                If _Dt.Data.Rows.Count > 0 Then
                    ' Each row becomes a new record, with the Suborden_ prefix dropped on the date
                    ' and movement properties; each column value arrives as Object and is
                    ' converted implicitly to the property type on assignment.
                    _Retorno = (From A In _Dt.Data.Rows() Select New TRegExp_Suborden_Encabezado_Par With _
                                                                        {.Emp_Id = A("Emp_Id"),
                                                                         .Suc_Id = A("Suc_Id"),
                                                                         .Orden_Id = A("Orden_Id"),
                                                                         .CC_ID = A("CC_ID"),
                                                                         .Suborden_Total = A("Suborden_Total"),
                                                                         .Estatus_Id = A("Estatus_Id"),
                                                                         .Fec_Activar = A("Suborden_Fec_Activar"),
                                                                         .Fec_Despacho = A("Suborden_Fec_Despacho"),
                                                                         .Mov_Bodega = A("Suborden_Mov_Bodega"),
                                                                         .Mov_Id = A("Suborden_Mov_Id"),
                                                                         .Fec_Imprime = A("Suborden_Fec_Imprime"),
                                                                         .EstatusNombre = A("Estatus_Nombre")}).ToList()
                Else
                    ' An empty list, not Nothing, signals that the query ran but matched no rows.
                    _Retorno = New List(Of TRegExp_Suborden_Encabezado_Par)
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Dt.MSG_Error, "ListaPorOrden")
                _MsgError = _Dt.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaPorOrden")
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return _Retorno
    End Function

    ''' <summary>
    ''' Filters depend on Col and pEstados_Orden. With Col.Orden_Id above 0 it returns that order's
    ''' suborders, leaving out one status when pEstados_Orden is not blank; with Orden_Id 0 or less
    ''' it spans all orders of the company and CC_ID and excludes every status in the set built from
    ''' pEstados_Orden. Suc_Id filters only when above 0. Results, empty list and Nothing behave as
    ''' in the parameterless overload.
    ''' </summary>
    Public Function ListaPorOrden(ByVal pEstados_Orden As String) As List(Of TRegExp_Suborden_Encabezado_Par)
        Dim _Retorno As List(Of TRegExp_Suborden_Encabezado_Par) = Nothing
        Try
            Dim _Dt As New TQuery(_Transaccion.Conexion)

            Dim joinTable01 As New TJoin(TTipoJoin.Left, "Exp_Estatus", "ES", True)
            joinTable01.Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TField("ES", "Emp_Id"))
            joinTable01.Where(New TField("A", "Estatus_id"), OperadoresFiltros.igual, New TField("ES", "Estatus_id"))

            With _Dt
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

                .From(New TFrom("Exp_Suborden_Encabezado_Par", "A", True))
                .From(joinTable01)

                .Where(New TField("A", "Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                ' Example: Col.Orden_Id = 10 with pEstados_Orden "B" gives order 10's rows where
                ' Estatus_Id is not "B"; with an empty or all-blank string it gives all of order
                ' 10's rows. A Nothing pEstados_Orden throws at Trim in this branch, and the Catch
                ' turns it into a Nothing result.
                If _Cols.Orden_Id > 0 Then
                    .Where(New TField("A", "Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))
                    If pEstados_Orden.Trim.Length > 0 Then
                        ' In this branch the whole string is one value compared with Diferente,
                        ' not a set of statuses.
                        .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.Diferente, New TValue(pEstados_Orden))
                    End If
                Else
                    ' Without an order number the string goes to TConjunto for a not-in filter,
                    ' with no blank check first.
                    .Where(New TField("A", "Estatus_Id"), OperadoresFiltros.No_En, New TConjunto(pEstados_Orden))
                End If
                .Where(New TField("A", "CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_ID))
                ' Suc_Id 0 or less leaves the branch unfiltered, so rows from every branch are
                ' returned.
                If _Cols.Suc_Id > 0 Then
                    .Where(New TField("A", "Suc_Id"), OperadoresFiltros.igual, New TValue(_Cols.Suc_Id))
                End If
            End With

            If _Dt.Open() Then
                If _Dt.Data.Rows.Count > 0 Then
                    _Retorno = (From A In _Dt.Data.Rows() Select New TRegExp_Suborden_Encabezado_Par With _
                                                                        {.Emp_Id = A("Emp_Id"),
                                                                         .Suc_Id = A("Suc_Id"),
                                                                         .Orden_Id = A("Orden_Id"),
                                                                         .CC_ID = A("CC_ID"),
                                                                         .Suborden_Total = A("Suborden_Total"),
                                                                         .Estatus_Id = A("Estatus_Id"),
                                                                         .Fec_Activar = A("Suborden_Fec_Activar"),
                                                                         .Fec_Despacho = A("Suborden_Fec_Despacho"),
                                                                         .Mov_Bodega = A("Suborden_Mov_Bodega"),
                                                                         .Mov_Id = A("Suborden_Mov_Id"),
                                                                         .Fec_Imprime = A("Suborden_Fec_Imprime"),
                                                                         .EstatusNombre = A("Estatus_Nombre")}).ToList()
                Else
                    _Retorno = New List(Of TRegExp_Suborden_Encabezado_Par)
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Dt.MSG_Error, "ListaPorOrden")
                _MsgError = _Dt.MSG_Error
                Return Nothing
            End If

        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "ListaPorOrden")
            _MsgError = ex.Message
            Return Nothing
        End Try
        Return _Retorno
    End Function

    ''' <summary>
    ''' Marks the rows matching all four keys with Estatus_Id "B" rather than deleting them. The
    ''' signature takes pCC_Id before pOrden_Id, the reverse of the filter order, so callers must
    ''' pass arguments in signature order. Failures only fill _MsgError and are not logged.
    ''' </summary>
    Public Function Borrar_Orden(ByVal pEmp_Id As Integer, ByVal pSuc_Id As Integer, ByVal pCC_Id As Integer, ByVal pOrden_Id As Integer) As Boolean
        Try
            Dim ClsUpd As New TUpdate(_Transaccion.Conexion)
            With ClsUpd
                .Table = "Exp_Suborden_Encabezado_Par"
                .SetValue("Estatus_Id", New TValue("B"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.igual, New TValue(pOrden_Id))
                .Where(New TField("CC_ID"), OperadoresFiltros.igual, New TValue(pCC_Id))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets the status and stamps exactly one date with TGetDate: Suborden_Fec_Imprime when
    ''' pImprime is True, otherwise Suborden_Fec_Despacho, so a call that omits pImprime records the
    ''' dispatch date. Keys come from the arguments, with pCC_Id before pOrden_Id.
    ''' </summary>
    Public Function Modifica_OrdenEstado(ByVal pEmp_Id As Integer,
                                        ByVal pSuc_Id As Integer,
                                        ByVal pCC_Id As Integer,
                                        ByVal pOrden_Id As Integer,
                                        ByVal pEstado As String,
                                        Optional ByVal pImprime As Boolean = False) As Boolean
        Try
            Dim ClsUpd As New TUpdate(_Transaccion.Conexion)
            With ClsUpd
                .Table = "Exp_Suborden_Encabezado_Par"
                .SetValue("Estatus_Id", New TValue(pEstado))
                If pImprime Then
                    .SetValue("Suborden_Fec_Imprime", New TGetDate)
                Else
                    .SetValue("Suborden_Fec_Despacho", New TGetDate)
                End If
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.igual, New TValue(pOrden_Id))
                .Where(New TField("CC_ID"), OperadoresFiltros.igual, New TValue(pCC_Id))

                If ClsUpd.Execute Then
                    Return True
                Else
                    _MsgError = ClsUpd.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Stores pMov in Suborden_Mov_Id and pMov_Bodega in Suborden_Mov_Bodega for the four-key
    ''' match; Suborden_Mov_Id is the column Picking_Obtener_Traslado reads back.
    ''' </summary>
    Public Function Modifica_OrdenMov(ByVal pEmp_Id As Integer,
                                        ByVal pSuc_Id As Integer,
                                        ByVal pCC_Id As Integer,
                                        ByVal pOrden_Id As Integer,
                                        ByVal pMov As Integer,
                                       ByVal pMov_Bodega As Integer) As Boolean
        Try
            Dim ClsUpd As New TUpdate(_Transaccion.Conexion)
            With ClsUpd
                .Table = "Exp_Suborden_Encabezado_Par"
                .SetValue("Suborden_Mov_Id", New TValue(pMov))
                .SetValue("Suborden_Mov_Bodega", New TValue(pMov_Bodega))
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(pEmp_Id))
                .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(pSuc_Id))
                .Where(New TField("Orden_Id"), OperadoresFiltros.igual, New TValue(pOrden_Id))
                .Where(New TField("CC_ID"), OperadoresFiltros.igual, New TValue(pCC_Id))
                If .Execute Then
                    Return True
                Else
                    _MsgError = .MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the same "B" status as Borrar_Orden, but the keys come from Col and Suc_Id is not
    ''' filtered, so the rows for that Emp_Id, CC_ID and Orden_Id change in every branch. Example:
    ''' Col with Emp_Id 1, CC_ID 2, Orden_Id 10 updates the rows for Suc_Id 3 and 4 together,
    ''' whatever Col.Suc_Id holds.
    ''' </summary>
    Public Function Modifica_Estatus_Orden() As Boolean
        Try
            Dim _Up As New TUpdate(_Transaccion.Conexion)
            With _Up
                .Table = "Exp_Suborden_Encabezado_Par"
                .SetValue("Estatus_Id", New TValue("B"))

                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(_Cols.Emp_Id))
                .Where(New TField("CC_ID"), OperadoresFiltros.igual, New TValue(_Cols.CC_ID))
                .Where(New TField("Orden_Id"), OperadoresFiltros.igual, New TValue(_Cols.Orden_Id))

                If Not .Execute Then
                    Me._MsgError = .MSG_Error
                    Return False
                End If
            End With

            Return True
        Catch ex As Exception
            Me._MsgError = ex.Message
            Return False
        End Try
    End Function
#End Region

#Region "Metodos Nativos"
    Protected Overrides Function GetNext_Identity() As Long
        Throw New NotImplementedException
    End Function

    ''' <summary>
    ''' Copies the first row of the first table in _Data into Col after initializing it. ListKey
    ''' calls it only after adding a table with at least one row; called with no rows, Rows(0)
    ''' throws.
    ''' </summary>
    Protected Overrides Sub Record_Load()
        _Cols.Initialize()
        With _Data.Tables(0).Rows(0)
            _Cols.Emp_Id = .Item("Emp_Id")
            _Cols.Suc_Id = .Item("Suc_Id")
            _Cols.Orden_Id = .Item("Orden_Id")
            _Cols.CC_ID = .Item("CC_ID")
            _Cols.Suborden_Total = .Item("Suborden_Total")
            _Cols.Estatus_Id = .Item("Estatus_Id")
            _Cols.Fec_Activar = .Item("Suborden_Fec_Activar")
            _Cols.Fec_Despacho = .Item("Suborden_Fec_Despacho")
            _Cols.Mov_Bodega = .Item("Suborden_Mov_Bodega")
            _Cols.Mov_Id = .Item("Suborden_Mov_Id")
            _Cols.Fec_Imprime = .Item("Suborden_Fec_Imprime")

            ' Estatus_Nombre comes from the left-joined Exp_Estatus table, not from the suborder
            ' row itself.
            _Cols.EstatusNombre = .Item("Estatus_Nombre")
        End With

    End Sub

    ''' <summary>
    ''' The parameters are untyped, so they arrive as Object. Their positional order is empresaId,
    ''' sucursalId, ordenId, callCenterId, which differs from Borrar_Orden and the Modifica methods,
    ''' where the CC key comes before the order. The method sets Estatus_Picking to "AP" and records
    ''' the user and the picking time for the four-key match.
    ''' </summary>
    Public Function Picking_Aplicar_Picking(usuarioId, empresaId, sucursalId, ordenId, callCenterId) As Boolean
        Try
            Dim updatePicking As New TUpdate(_Transaccion.Conexion)
            With updatePicking
                .Table = "Exp_Suborden_Encabezado_Par"
                .SetValue("Estatus_Picking", New TValue("AP"))
                .SetValue("Usuario_Id_Picking", New TValue(usuarioId))
                ' GETDATE() is given as a TField, the type used for column names elsewhere, rather
                ' than as a TValue like the other set values.
                .SetValue("Suborden_Fec_Picking", New TField("GETDATE()"))
                .Where(New TField("Emp_Id"), OperadoresFiltros.igual, New TValue(empresaId))
                .Where(New TField("Suc_Id"), OperadoresFiltros.igual, New TValue(sucursalId))
                .Where(New TField("Orden_id"), OperadoresFiltros.igual, New TValue(ordenId))
                .Where(New TField("CC_Id"), OperadoresFiltros.igual, New TValue(callCenterId))
                If .Execute Then
                    Return True
                Else
                    MENSAJES.Metodos.Save_Msg(Me, updatePicking.MSG_Error, "Picking_Aplicar_Picking")
                    _MsgError = updatePicking.MSG_Error
                    Return False
                End If
            End With
        Catch ex As Exception
            ' Unlike the other methods, this log entry is labelled with ex.Source rather than the
            ' method name.
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Answers whether the suborder row for these keys has Estatus_Picking "PE". A query failure
    ''' also returns False, so only _MsgError tells an error apart from "not pending". On a hit it
    ''' sets _Eof and calls Clear, but it loads nothing into _Data or Col.
    ''' </summary>
    Public Function Picking_Suborden_Esta_Pendiente(empresaId As Integer, sucursalId As Integer, callCenterId As Integer, ordenId As Integer) As Boolean
        Dim Resultado As Boolean = False
        Try
            Dim _Dt As New TQuery(_Transaccion.Conexion)
            ' With Distinct on Orden_Id, duplicate matching rows collapse into one; only whether
            ' any row exists decides the result.
            _Dt.Distinct = True

            _Dt.Selected(New TField("", "Orden_Id"))

            _Dt.From(New TFrom("Exp_Suborden_Encabezado_Par", True))
            _Dt.Where(New TField("", "Emp_Id"), OperadoresFiltros.igual, New TValue(empresaId))
            _Dt.Where(New TField("", "Suc_Id"), OperadoresFiltros.igual, New TValue(sucursalId))
            _Dt.Where(New TField("", "CC_Id"), OperadoresFiltros.igual, New TValue(callCenterId))
            _Dt.Where(New TField("", "Orden_Id"), OperadoresFiltros.igual, New TValue(ordenId))
            _Dt.Where(New TField("", "Estatus_Picking"), OperadoresFiltros.igual, New TValue("PE"))

            If _Dt.Open Then
                If _Dt.RowCount > 0 Then
                    _Eof = False
                    Clear()
                    Resultado = True
                Else
                    _Eof = True
                    Resultado = False
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, _Dt.MSG_Error, "Picking_Suborden_Esta_Pendiente")
                _MsgError = _Dt.MSG_Error
                Resultado = False
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Picking_Suborden_Esta_Pendiente")
            _MsgError = ex.Message
            Resultado = False
        End Try
        Return Resultado
    End Function

    ''' <summary>
    ''' Has no declared return type, so the result is an Object: the Suborden_Mov_Id stored by
    ''' Modifica_OrdenMov, or Nothing when that value is 0, when no row matches, or when the query
    ''' fails. The argument order puts ordenId before callCenterId.
    ''' </summary>
    Public Function Picking_Obtener_Traslado(empresaId, sucursalId, ordenId, callCenterId)
        Dim Resultado = Nothing

        Try
            Dim query As New TQuery(_Transaccion.Conexion)

            query.Selected(New TField("", "Suborden_Mov_Id"))

            query.From(New TFrom("Exp_Suborden_Encabezado_Par", True))
            query.Where(New TField("", "Emp_Id"), OperadoresFiltros.igual, New TValue(empresaId))
            query.Where(New TField("", "Suc_Id"), OperadoresFiltros.igual, New TValue(sucursalId))
            query.Where(New TField("", "Orden_Id"), OperadoresFiltros.igual, New TValue(ordenId))
            query.Where(New TField("", "CC_Id"), OperadoresFiltros.igual, New TValue(callCenterId))

            If query.Open() Then
                If query.RowCount > 0 Then
                    ' Each row overwrites Resultado, so with several matching rows the last one
                    ' read wins. Example: a stored Suborden_Mov_Id of 0 yields Nothing, and a
                    ' stored 57 yields 57.
                    For Each row As DataRow In query.Data.Rows
                        ' IIf evaluates both branches before choosing; here both are plain reads
                        ' of the same column.
                        Resultado = IIf(row.Item("Suborden_Mov_Id") = 0, Nothing, row.Item("Suborden_Mov_Id"))
                    Next

                    _Eof = False
                    Clear()
                End If
            Else
                MENSAJES.Metodos.Save_Msg(Me, query.MSG_Error, "Picking_Obtener_Traslado")
                _MsgError = query.MSG_Error
            End If
        Catch ex As Exception
            MENSAJES.Metodos.Save_Msg(Me, ex.Message, "Picking_Obtener_Traslado")
            _MsgError = ex.Message
        End Try

        Return Resultado
    End Function
#End Region

End Class
