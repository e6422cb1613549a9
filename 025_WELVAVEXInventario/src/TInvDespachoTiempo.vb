' Reads dispatch timing records from `Inv_Despacho_Tiempo` and turns each row into a
' `TRegInvDespachoTiempo`. Both listing methods scope the query to the company and CEDI held in
' `Col`, so callers must set `Col.Emp_Id` and `Col.CEDI_Id` before listing. Optional filters come
' from a `ParamFilter`. `Lista` reads the time table alone, while
' `Lista_Tiempo_Despachos_Por_Estados` also joins each row to its dispatch header and keeps only
' headers in a given set of states. Results are ordered by `Consecutivo`, and Nothing stands for
' both an empty result and a failure.
Imports WELVAVEX.AccesoDatos
Imports WELVAVEX.AccesoTablas
Imports WELVAVEX.MENSAJES

Public Class TInvDespachoTiempo
    Inherits TManagerTable

#Region "Atributos"

    ''' <summary>
    ''' Holds the scope values read by both listing methods; only `Emp_Id` and `CEDI_Id` are used as
    ''' filters.
    ''' </summary>
    Private _Cols As TRegInvDespachoTiempo

#End Region

#Region "Constructor de la clase"

    ''' <summary>
    ''' A fresh record is created so `Col` is never Nothing after construction; its company and CEDI
    ''' keep their default values until the caller sets them.
    ''' </summary>
    Public Sub New(pConexion As Acceso_Generico)
        MyBase.New(pConexion)
        _Cols = New TRegInvDespachoTiempo
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Replacing `Col` changes the company and CEDI scope of every later listing call.
    ''' </summary>
    Public Property Col As TRegInvDespachoTiempo
        Get
            Return _Cols
        End Get
        Set(value As TRegInvDespachoTiempo)
            _Cols = value
        End Set
    End Property

#End Region

#Region "Metedos TAvance "

    Public Overrides Function Insert() As Boolean
        Return True
    End Function

    Public Overrides Function List(Param As ParamFilter) As Boolean

    End Function

    Public Overrides Function ListKey() As Boolean
        Return True
    End Function

    Public Overrides Function Modify() As Boolean
        Return True
    End Function

    Public Overrides Function Remove() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Same filters and mapping as `Lista`, plus a left join to `Inv_Despacho_Encabezado` and a
    ''' filter on header state taken from `pEstados`.
    ''' </summary>
    Public Function Lista_Tiempo_Despachos_Por_Estados(Param As ParamFilter, pEstados As String) As List(Of TRegInvDespachoTiempo)
        Try
            ' The join matches a time row to its header on all five keys (company, CEDI, branch,
            ' order and sub-order), so a header from another branch with the same order number is
            ' not picked up.
            Dim mJoinSql As TJoin = New TJoin(TTipoJoin.Left, "Inv_Despacho_Encabezado", "DE", True)
            mJoinSql.Where(New TField("DE", "Emp_Id"), OperadoresFiltros.Igual, New TField("A", "Emp_Id"))
            mJoinSql.Where(New TField("DE", "CEDI_Id"), OperadoresFiltros.Igual, New TField("A", "CEDI_Id"))
            mJoinSql.Where(New TField("DE", "SubPedido_Id"), OperadoresFiltros.Igual, New TField("A", "SubPedido_Id"))
            mJoinSql.Where(New TField("DE", "Pedido_Id"), OperadoresFiltros.Igual, New TField("A", "Pedido_Id"))
            mJoinSql.Where(New TField("DE", "Suc_Id"), OperadoresFiltros.Igual, New TField("A", "Suc_Id"))

            Dim mQ As TQuery = New TQuery(_Transaccion.Conexion)
            mQ.Selected(New TField("A", "Consecutivo"))
            mQ.Selected(New TField("A", "Emp_Id"))
            mQ.Selected(New TField("A", "CEDI_Id"))
            mQ.Selected(New TField("A", "Suc_Id"))
            mQ.Selected(New TField("A", "Pedido_Id"))
            mQ.Selected(New TField("A", "SubPedido_Id"))
            mQ.Selected(New TField("A", "Detalle_Id"))
            mQ.Selected(New TField("A", "Detalle_Usuario_Id"))
            mQ.Selected(New TField("A", "Detalle_Estado"))
            mQ.Selected(New TField("A", "Detalle_Fecha"))
            mQ.From(New TFrom("Inv_Despacho_Tiempo", "A", True))
            mQ.From(mJoinSql)
            mQ.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQ.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))
            ' Because this condition is on the joined alias, a time row with no matching header
            ' has no state and cannot pass it, which makes the left join behave like an inner join
            ' here.
            mQ.Where(New TField("DE", "Desp_Estado"), OperadoresFiltros.en, New TConjunto(pEstados))

            ' Each optional filter is added only for a positive value; for example `Pedido = 5`
            ' with `SubPedido = 0` adds `Pedido_Id = 5` and leaves sub-orders unfiltered.
            If Param.Pedido > 0 Then
                mQ.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))
            End If

            If Param.SubPedido > 0 Then
                mQ.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Param.SubPedido))
            End If

            If Param.Sucursal > 0 Then
                mQ.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If

            If Param.Usuario > 0 Then
                mQ.Where(New TField("A", "Detalle_Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            End If

            ' An empty or Nothing `Estado` adds no state filter on the time row itself.
            If Param.Estado <> "" Then
                mQ.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If

            ' Ascending `Consecutivo` returns the time entries in the order they were recorded
            ' under that sequence.
            mQ.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Ascendente)
            If mQ.Open Then
                If mQ.RowCount > 0 Then
                    ' Rows are read through late binding by column name, and each value is
                    ' assigned to the record through implicit conversion.
                    Return mQ.Data.Rows.Cast(Of Object).Select(Function(A) New TRegInvDespachoTiempo With {
                        .Consecutivo = A("Consecutivo"),
                        .Emp_Id = A("Emp_Id"),
                        .CEDI_Id = A("CEDI_Id"),
                        .Suc_Id = A("Suc_Id"),
                        .Pedido_Id = A("Pedido_Id"),
                        .SubPedido_Id = A("SubPedido_Id"),
                        .Detalle_Id = A("Detalle_Id"),
                        .Detalle_Usuario_Id = A("Detalle_Usuario_Id"),
                        .Detalle_Estado = A("Detalle_Estado"),
                        .Detalle_Fecha = A("Detalle_Fecha")
                    }).ToList
                End If
            Else
                Save_Msg(Me, mQ.MSG_Error, "ListaProveedores")
                _MsgError = mQ.MSG_Error
                Return Nothing
            End If
            ' Reached when the query succeeds with zero rows; no message is set and `_Eof` is
            ' untouched, so only `_MsgError` tells an empty result from a failure.
            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists time rows for the scoped company and CEDI with the same optional filters, without
    ''' joining the dispatch header or filtering by header state.
    ''' </summary>
    Public Function Lista(Param As ParamFilter) As List(Of TRegInvDespachoTiempo)
        Try

            Dim mQ As TQuery = New TQuery(_Transaccion.Conexion)
            mQ.Selected(New TField("A", "Consecutivo"))
            mQ.Selected(New TField("A", "Emp_Id"))
            mQ.Selected(New TField("A", "CEDI_Id"))
            mQ.Selected(New TField("A", "Suc_Id"))
            mQ.Selected(New TField("A", "Pedido_Id"))
            mQ.Selected(New TField("A", "SubPedido_Id"))
            mQ.Selected(New TField("A", "Detalle_Id"))
            mQ.Selected(New TField("A", "Detalle_Usuario_Id"))
            mQ.Selected(New TField("A", "Detalle_Estado"))
            mQ.Selected(New TField("A", "Detalle_Fecha"))
            mQ.From(New TFrom("Inv_Despacho_Tiempo", "A", True))
            ' Company and CEDI are always applied, so if `Col` still holds its defaults, the query
            ' matches only rows with those values.
            mQ.Where(New TField("A", "Emp_Id"), OperadoresFiltros.Igual, New TValue(_Cols.Emp_Id))
            mQ.Where(New TField("A", "CEDI_Id"), OperadoresFiltros.Igual, New TValue(_Cols.CEDI_Id))

            If Param.Pedido > 0 Then
                mQ.Where(New TField("A", "Pedido_Id"), OperadoresFiltros.Igual, New TValue(Param.Pedido))
            End If

            If Param.SubPedido > 0 Then
                mQ.Where(New TField("A", "SubPedido_Id"), OperadoresFiltros.Igual, New TValue(Param.SubPedido))
            End If

            If Param.Sucursal > 0 Then
                mQ.Where(New TField("A", "Suc_Id"), OperadoresFiltros.Igual, New TValue(Param.Sucursal))
            End If

            If Param.Usuario > 0 Then
                mQ.Where(New TField("A", "Detalle_Usuario_Id"), OperadoresFiltros.Igual, New TValue(Param.Usuario))
            End If

            If Param.Estado <> "" Then
                mQ.Where(New TField("A", "Detalle_Estado"), OperadoresFiltros.Igual, New TValue(Param.Estado))
            End If

            mQ.OrdenBy(New TField("A", "Consecutivo"), TipoOrden.Ascendente)
            If mQ.Open Then
                If mQ.RowCount > 0 Then
                    Return mQ.Data.Rows.Cast(Of Object).Select(Function(A) New TRegInvDespachoTiempo With {
                        .Consecutivo = A("Consecutivo"),
                        .Emp_Id = A("Emp_Id"),
                        .CEDI_Id = A("CEDI_Id"),
                        .Suc_Id = A("Suc_Id"),
                        .Pedido_Id = A("Pedido_Id"),
                        .SubPedido_Id = A("SubPedido_Id"),
                        .Detalle_Id = A("Detalle_Id"),
                        .Detalle_Usuario_Id = A("Detalle_Usuario_Id"),
                        .Detalle_Estado = A("Detalle_Estado"),
                        .Detalle_Fecha = A("Detalle_Fecha")
                    }).ToList
                End If
            Else
                Save_Msg(Me, mQ.MSG_Error, "ListaProveedores")
                _MsgError = mQ.MSG_Error
                Return Nothing
            End If
            ' A successful query with no rows returns Nothing rather than an empty list, so
            ' callers must test for Nothing before iterating.
            Return Nothing
        Catch ex As Exception
            Save_Msg(Me, ex.Message, ex.Source)
            _MsgError = ex.Message
            Return Nothing
        End Try
    End Function

#End Region

#Region " Metodos Privados "

    Protected Overrides Sub Record_Load()

    End Sub

    Protected Overrides Function GetNext_Identity() As Long
        Return 0
    End Function

#End Region

End Class
